Imports System.Text.RegularExpressions
Imports System.Web
Imports DrataVia.SelbeRa.Management
Imports DrataVia.SelbeRa.Structs
Imports Xunit
Imports Enc = DrataVia.Library.Encryption

Namespace SelbeRa

    ''' <summary>
    ''' The old-generation forms designer (014) through its markup as the site compiles it (tests/Site.vb): a form made
    ''' on its settings screen, and the data-source dialog of its editor. The form list and the editor ask the licence
    ''' for their feature, so without one the designing of fields stops there.
    ''' </summary>
    Public Class SelbeRaUITests
        Inherits UsersTest

        Private Shared Function NewBrowser() As Browser
            Dim login As String = NewLogin("sbr")
            CreateUser(login, "Secret#123")
            Return New Browser(login)
        End Function

        ''' <summary>
        ''' The administration menu's entry for the old forms, through the program's menu management (its settings
        ''' screens check it); no readers: every user, since without a licence a reader list admits no one.
        ''' </summary>
        Private Shared Sub AdminMenuEntry()
            NewRequest()
            Dim menu = DrataVia.Menu.Management.MenuConfig.GetInfobyAlias("admin")
            If menu Is Nothing OrElse menu.Id < 1 Then
                menu = New DrataVia.Objects.Menu With {.MenuAlias = "admin", .Readers = "", .Editors = "", .Languages = ""}
                menu.Id = DrataVia.Menu.Management.MenuConfig.Add(menu)
            End If
            If Not DrataVia.Menu.Management.MenuItem.List("admin", "/WFAdmin/SelbeRa/Formularios.aspx").Any() Then
                DrataVia.Menu.Management.MenuItem.Add(New DrataVia.Objects.MenuItem With {.ParentMenu = menu, .Hierarchy = "002", .Name = "SelbeRa", .Url = "/WFAdmin/SelbeRa/Formularios.aspx", .Readers = ""})
            End If
        End Sub

        Private Shared Function NewForm(title As String) As confFormulario
            Dim area = NewArea("SelbeRa")
            Dim form As New confFormulario With {.PortalID = area.Portal.Id, .AreaID = area.Id, .Titulo = title,
                                                 .Apelido = "S" & Guid.NewGuid().ToString("N").Substring(0, 12)}
            form.Id = New DLFormulario().Add(form, 0)
            Return form
        End Function

        ''' <summary>The rows a repeater rendered, by the inputs named after one of its template controls.</summary>
        Private Shared Function RowFields(b As Browser, name As String) As String()
            Return Regex.Matches(b.Html, "name=""([^""]*\$" & name & ")""").Cast(Of Match)().Select(Function(m) m.Groups(1).Value).ToArray()
        End Function

        <Fact>
        Public Sub FormMadeOnTheSettingsScreenOpensTheEditorWhichAsksTheLicence()
            AdminMenuEntry()
            Dim area = NewArea("SelbeRa")
            Dim formAlias As String = "S" & Guid.NewGuid().ToString("N").Substring(0, 12)
            Dim b = NewBrowser().Open("WFAdmin/SelbeRa/FormEdit.aspx", "AREAID=" & HttpUtility.UrlEncode(Enc.EncNumber(area.Id)))
            b.Set("txttitulo", "Pedido de compra").Set("txtapelido", formAlias).Click("btnok")

            Dim made As confFormulario = New DLFormulario().GetInfo_Apelido(formAlias, 0)
            Assert.Equal(area.Id, made.AreaID)
            Assert.Equal("Pedido de compra", made.Titulo)
            Assert.Contains("Editor/MainEditor.aspx", b.Answer.Location)
            Assert.Equal(made.Id, Enc.DecNumber(HttpUtility.ParseQueryString(New Uri(New Uri("http://site/"), b.Answer.Location).Query)("ID")))

            ' the editor (and the form list) ask the licence for the designer, and none is installed
            b.Open("WFAdmin/SelbeRa/Editor/MainEditor.aspx", b.Answer.Location.Substring(b.Answer.Location.IndexOf("?"c) + 1))
            Assert.EndsWith("AccessDenied.htm", b.Answer.Location)
            Assert.EndsWith("AccessDenied.htm", b.Open("WFAdmin/SelbeRa/Formularios.aspx").Answer.Location)
        End Sub

        <Fact>
        Public Sub ProcedureDataSourceIsTestedSavedAndReopened()
            Dim form = NewForm("Consulta")
            Dim b = NewBrowser().Open("WFAdmin/SelbeRa/Editor/ConfigDataSources.aspx", "FormId=" & form.Id)
            b.Click("btnInserirSQL")
            b.Set("lstconnection", "ConnectionString").Set("txtprocname", "frm_GetFormulario_Apelido").Click("btnconfig")
            Assert.Single(RowFields(b, "txtpartstvalue"))

            b.Set("txtpartstvalue", form.Apelido).Click("btntest")
            ' the columns the procedure answered, offered as the source's fields
            Assert.Contains("FOR_C_TITULO", b.Text)
            b.Click("btnok")
            Assert.Contains("CloseAndRebind(false);", b.Html)

            ' the editor's list opens the saved source by its name
            b.Open("WFAdmin/SelbeRa/Editor/ConfigDataSources.aspx", "FormId=" & form.Id & "&SourceType=PROCEDURE&NomeProc=" & HttpUtility.UrlEncode(Enc.EncQueryStr("frm_GetFormulario_Apelido (0)")))
            Assert.Equal("frm_GetFormulario_Apelido", b.Field("txtprocname"))
            Assert.Equal(form.Apelido, b.Field("txtpartstvalue"))
        End Sub

        <Fact>
        Public Sub UnknownProcedureIsReportedAndCannotBeTested()
            Dim form = NewForm("Sem procedure")
            Dim b = NewBrowser().Open("WFAdmin/SelbeRa/Editor/ConfigDataSources.aspx", "FormId=" & form.Id)
            b.Click("btnInserirSQL").Set("lstconnection", "ConnectionString").Set("txtprocname", "frm_NoSuchProcedure").Click("btnconfig")
            Assert.Contains("alert('" & MngGlossary.GetText("T93") & "!');", b.Html)
            Assert.DoesNotContain("btntest", b.Html)
        End Sub

        <Fact>
        Public Sub RestDataSourceTakesParameterAndHeaderRows()
            Dim form = NewForm("Servico")
            Dim b = NewBrowser().Open("WFAdmin/SelbeRa/Editor/ConfigDataSources.aspx", "FormId=" & form.Id)
            b.Click("btnInserirRest")
            b.Click("btnAdd").Click("btnAdd")
            Dim parameters = RowFields(b, "txtKey").Where(Function(n) Not n.Contains("restHeaders")).ToArray()
            Assert.Equal(2, parameters.Length)
            b.Set(parameters(0), "cliente").Set(parameters(1), "pedido")
            b.Set("restHeaders$ddlKeys", "Accept").Click("restHeaders$btnAdd")
            Assert.Equal("Accept", b.Field(RowFields(b, "txtKey").Single(Function(n) n.Contains("restHeaders"))))

            ' a removed parameter row leaves the other with its value
            b.Click(parameters(0).Replace("txtKey", "btnRemove"))
            parameters = RowFields(b, "txtKey").Where(Function(n) Not n.Contains("restHeaders")).ToArray()
            Assert.Equal({"pedido"}, parameters.Select(Function(n) b.Field(n)))
        End Sub

        <Fact>
        Public Sub FormContainerSettingsOfferThePortalsAndFillTheirListsFromThePickerService()
            Dim area = NewArea("SelbeRa")
            Dim b = NewBrowser().Open("WFContent/Modules/SelbeRa/formcontainer.aspx")
            Assert.Contains(">" & area.Portal.Name & "<", b.Html)
            ' the lists' change calls, answered by the picker's web service
            Assert.Matches("onchange=""GetAreaListfpkSelForm\(\)""", b.Html)
            Assert.Contains("function GetAreaListfpkSelForm()", b.Html)
            Assert.Contains("function GetFormsListfpkSelForm()", b.Html)
            Assert.Contains("/WFControls/SelbeRa/FormPickerService.asmx", b.Html)
        End Sub

    End Class

End Namespace
