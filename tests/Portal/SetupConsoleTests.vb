Imports System.IO
Imports System.Text.RegularExpressions
Imports DrataVia.DataAccess
Imports DrataVia.DataAccess.Controls
Imports Xunit
Imports Enc = DrataVia.Library.Encryption
Imports RequestAction = DrataVia.ValdaRex.ValueObjects.RequestSettings.RequestAction

Namespace Portal

    ''' <summary>
    ''' The setup console (Configuration.aspx, DrataVia.ValdaRex.UI's Configuration2 and Configurator), which the site lets through before
    ''' the licence check, tried through its markup. Outside setup mode (the site's web.config) it opens with the
    ''' configuration password. Its setup jobs run on a copy of web/ in setup mode whose connections point at a database
    ''' of its own, dratavia_setuptest, made anew and empty for each setup; that site also answers over HTTP, since the
    ''' setup republishes the pages by requesting them from the site's own address.
    ''' </summary>
    Public Class SetupConsoleTests
        Inherits UsersTest

        Private Shared ReadOnly web As String = SiteHost.WebFolder
        Private Shared ReadOnly copy As String = Path.Combine(Path.GetTempPath(), "setup-site")
        Private Shared setUpDone As Boolean

        Private Shared ReadOnly setupSite As New Lazy(Of SiteHost)(
            Function()
                Dim site As SiteHost = SiteHost.Over(SiteHost.CopyOfWeb("setup-site", True, "dratavia_setuptest"))
                site.Listen()
                Return site
            End Function)

        Private Shared Function Scalar(sql As String) As Object
            Return DAContext.ExecuteScalar("WFFramework", New DACommand With {.CommandText = sql}, "")
        End Function

        ''' <summary>The console on the copy, after one setup (the button) on a new, empty database.</summary>
        Private Shared Function SetUp(button As String) As Browser
            Dim site As SiteHost = setupSite.Value
            Scalar("DROP DATABASE IF EXISTS dratavia_setuptest; CREATE DATABASE dratavia_setuptest CHARACTER SET utf8mb4")
            SiteHost.WriteConfig(copy, True, "dratavia_setuptest")
            Dim console As Browser = New Browser(site:=site).Open("Configuration.aspx").Click("btnsetup").Click(button)
            setUpDone = True
            Return console
        End Function

        ''' <summary>The console on the copy, whose database a setup has filled (this or an earlier test's).</summary>
        Private Shared Function SetUpConsole() As Browser
            If Not setUpDone Then SetUp("btnEmpty")
            Return New Browser(site:=setupSite.Value).Open("Configuration.aspx")
        End Function

        ''' <summary>The site's own console (setup mode off), opened with the configuration password of its web.config.</summary>
        Private Shared Function Console() As Browser
            Return New Browser().Open("Configuration.aspx").Set("txtconfigpwd", "configuracao").Click("btnlogin")
        End Function

        <Fact>
        Public Sub OutsideSetupModeItOpensWithTheConfigurationPasswordOnly()
            Dim b As Browser = New Browser().Open("Configuration.aspx")
            Assert.DoesNotContain("btnlicdet", b.Html)
            b.Set("txtconfigpwd", "configuracao ").Click("btnlogin")
            Assert.DoesNotContain("btnlicdet", b.Html)
            b.Set("txtconfigpwd", "configuracao").Click("btnlogin")
            Assert.Contains("btnlicdet", b.Html)
            Assert.DoesNotContain("txtconfigpwd", b.Html)
            Assert.DoesNotContain("btnEmpty", b.Html)
        End Sub

        <Fact>
        Public Sub LicenceResetsAndShowsTheSitesLicence()
            Dim text As String = Console().Click("btnlicense").Text
            Assert.Contains("Status : NotFound", text)
            Assert.DoesNotContain("DETALHES DA LICENCA", text)
        End Sub

        <Fact>
        Public Sub LicenceDetailsShowTheLicenceWithItsFeatures()
            Dim text As String = Console().Click("btnlicdet").Text
            Assert.Contains("Status : NotFound", text)
            Assert.Contains("DETALHES DA LICENCA", text)
        End Sub

        <Fact>
        Public Sub GrantsTryWritingInTheSitesFolders()
            Dim text As String = Console().Click("btngrants").Text
            Assert.Contains("Criação de arquivo (AppData): OK", text)
            Assert.Contains("Exclusão de diretório (Users): OK", text)
        End Sub

        <Fact>
        Public Sub DatabaseListsEachConnection()
            Assert.Contains("WFFramework (MySqlConnector) :", Console().Click("btndatabase").Text)
        End Sub

        <Fact>
        Public Sub ConfigurationShowsTheSitesSettings()
            Dim text As String = Console().Click("btnconfig").Text
            Assert.Contains("Status do site : Online", text)
            Assert.Contains("Path Fisico (WFContent) : " & web, text)
        End Sub

        <Fact>
        Public Sub EmptySetupInitialisesTheDatabaseFromTheProgramsScriptAndPublishesTheHomePage()
            Dim b As Browser = SetUp("btnEmpty")
            Assert.Contains("Banco de dados inicializado com sucesso!", b.Text)
            Assert.Contains("Configurações básicas importadas com sucesso!", b.Text)
            Assert.Contains("Página Home / home publicada com sucesso!", b.Text)
            Assert.DoesNotContain("errorItem", b.Html)
            Assert.Equal(2L, CLng(Scalar("SELECT COUNT(*) FROM dratavia_setuptest.WPCNT_CONTAINER")))
        End Sub

        <Fact>
        Public Sub BasicSetupAddsAPageForEachBaseModule()
            Dim b As Browser = SetUp("btnBasic")
            Assert.Contains("Estrutura básica criada com sucesso!", b.Text)
            Assert.Contains("Página Notícias / noticias publicada com sucesso!", b.Text)
            Assert.DoesNotContain("errorItem", b.Html)
            Assert.Equal(8L, CLng(Scalar("SELECT COUNT(*) FROM dratavia_setuptest.WPCCF_CONTENT_CONFIG")))
        End Sub

        <Fact>
        Public Sub DemoSetupLoadsTheDemoDataFilesAndForm()
            Dim b As Browser = SetUp("btnContent")
            Assert.Contains("Arquivos importados com sucesso!", b.Text)
            Assert.Contains("Formulário Contato / contato republicado com sucesso!", b.Text)
            Assert.Contains("Página Demonstração / demonstracao publicada com sucesso!", b.Text)
            Assert.DoesNotContain("errorItem", b.Html)
            ' the demo's news item as the news handler gives it: its image stands where the item's folder holds it
            Using Licence.GrantOn({setupSite.Value}, Features.News)
                Dim news As String = New Browser(site:=setupSite.Value).Open("WFContent/Modules/CentralNoticias/NewsHandler.ashx").Html
                Dim image As String = Regex.Match(news, "<imagem><!\[CDATA\[[^\]]*?(/WFContent/[^\]]+)\]\]>").Groups(1).Value
                Assert.True(File.Exists(Path.Combine(copy, image.TrimStart("/"c))), news)
            End Using
        End Sub

        <Fact>
        Public Sub AModuleInsertedInThePageEditorShowsInItsContainerOnThePublishedPage()
            SetUpConsole()
            ' the site restarted after its setup, as the README tells (the setup took setup mode out of its web.config)
            Dim site As SiteHost = SiteHost.Over(copy)
            Using Licence.GrantOn({site}, Features.Administration, Features.Approval)
                ' the page editor on the default template: its tool bar offers the site's modules, the template's zones and
                ' the setup's containers (its default, the one with a title, chosen)
                Dim editor As Browser = New Browser("admin", site:=site).Open("site/Home/home.ashx", "ACTION=" & Enc.EncNumber(RequestAction.DisplayPageEditor))
                Dim avatar As String = Regex.Match(editor.Html, "<option value=""(\d+)"">useravatar<").Groups(1).Value
                editor.Set("lstmodules", avatar).Set("lstareas", "DZMain").Set("txttitle", "Who is here").Click("btninsert")
                Dim shown As String = "class=""wfcontainer-title"">Who is here</h3>\s*<span class=""user"">Administrador</span>"
                Assert.Matches(shown, editor.Html)

                ' published by the request the setup's republication makes (over HTTP the licence check stops it), the page
                ' as visitors see it (exported from the template) shows the module in its container
                editor.Open("site/Home/home.ashx", "ACTION=" & Enc.EncNumber(RequestAction.Publish))
                Dim visit As String = New Browser("admin", site:=site).Open("site/Home/home.ashx").Html
                Assert.Matches(shown, visit)
                ' and its edit button goes back to the page editor
                Dim edit As Match = Regex.Match(visit, "id=""[^""]*btnedit""[^>]*home\.ashx\?ACTION=([^&']+)")
                Assert.Equal(RequestAction.DisplayPageEditor, CType(Enc.DecNumber(edit.Groups(1).Value), RequestAction))
            End Using
        End Sub

        <Fact>
        Public Sub ModulesRegistersTheSitesModulesAgainWithoutAnError()
            Dim text As String = SetUpConsole().Click("btnmodules").Text
            Assert.Contains("Nenhum módulo novo encontrado!", text)
            Assert.DoesNotContain("ERRO", text)
        End Sub

        <Fact>
        Public Sub ModulesRemovesAModuleWhoseFileIsGone()
            Dim b As Browser = SetUpConsole()
            Directory.Delete(Path.Combine(copy, "WFContent", "Modules", "Redirect"), True)
            Assert.Contains("REMOVIDO - 'redirect' - Redirect/Redirect.ascx", b.Click("btnmodules").Text)
            Assert.Equal(0L, CLng(Scalar("SELECT COUNT(*) FROM dratavia_setuptest.WPMOD_MODULE WHERE MOD_C_COMPONENT = 'Redirect/Redirect.ascx'")))
        End Sub

        <Fact>
        Public Sub LanguageSwitchesTheSitesCultureAndTheTextsTheSetupWrote()
            Dim text As String = SetUpConsole().Click("btnLanguage").Click("btnES").Text
            Assert.Contains("Mensagens atualizadas com sucesso para 'es'", text)
            Assert.Contains("<globalization culture=""es-ES"" uiCulture=""es-ES"" />", File.ReadAllText(Path.Combine(copy, "web.config")))
            Assert.Equal("Con título", Scalar("SELECT CNT_C_TITLE FROM dratavia_setuptest.WPCNT_CONTAINER WHERE CNT_C_FILENAME = 'titled.ascx'"))
            Assert.Equal("Usuarios", Scalar("SELECT MEI_C_NAME FROM dratavia_setuptest.WFMEI_MENUITEM WHERE MEI_C_URL = '/WFAdmin/Registration/Users.aspx'"))
        End Sub

    End Class

End Namespace
