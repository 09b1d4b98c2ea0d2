Imports System.Net
Imports DrataVia.WFWorkflow.Objects
Imports Xunit
Imports MobileConfigService = DrataVia.WFWorkflow.Services.MobileConfig

Namespace Portal

    ''' <summary>
    ''' The theme's and the mobile app's bundles (053 ThemeController, 064 PWAController, on the dotless stand-in), as the
    ''' site serves them over HTTP (tests/Site.vb's Listen), and the Theme Settings page through its markup.
    ''' </summary>
    Public Class ThemeTests
        Inherits UsersTest

        ''' <summary>What the site answers at the path over HTTP, with a user's credentials when one is given.</summary>
        Private Shared Function Fetch(path As String, Optional login As String = Nothing, Optional ByRef contentType As String = Nothing) As Byte()
            Dim port As Integer = SiteHost.Current.Listen()
            Using client As New WebClient()
                If login IsNot Nothing Then client.Headers(HttpRequestHeader.Authorization) = "Basic " & Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(login & ":Secret#123"))
                Dim answer As Byte() = client.DownloadData("http://127.0.0.1:" & port & "/" & path)
                contentType = client.ResponseHeaders(HttpResponseHeader.ContentType)
                Return answer
            End Using
        End Function

        Private Shared Function FetchText(path As String, Optional login As String = Nothing) As String
            Return Text.Encoding.UTF8.GetString(Fetch(path, login))
        End Function

        Private Shared Function NewLoginWithPassword() As String
            Dim login As String = NewLogin("thm")
            CreateUser(login, "Secret#123")
            Return login
        End Function

        ''' <summary>The administration menu's entry for the page (its check), through the program's menu management; no readers: every user.</summary>
        Private Shared Sub AdminMenuEntry(url As String)
            NewRequest()
            Dim menu = DrataVia.Menu.Management.MenuConfig.GetInfobyAlias("admin")
            If menu Is Nothing OrElse menu.Id < 1 Then
                menu = New DrataVia.Objects.Menu With {.MenuAlias = "admin", .Readers = "", .Editors = "", .Languages = ""}
                menu.Id = DrataVia.Menu.Management.MenuConfig.Add(menu)
            End If
            If Not DrataVia.Menu.Management.MenuItem.List("admin", url).Any() Then
                DrataVia.Menu.Management.MenuItem.Add(New DrataVia.Objects.MenuItem With {.ParentMenu = menu, .Hierarchy = "003", .Name = "Tema", .Url = url, .Readers = ""})
            End If
        End Sub

        <Fact>
        Public Sub ThemeSettingsCompilesTheCustomThemeThenStopsAtItsAdminMastersLicenceRefusal()
            AdminMenuEntry("/WFAdmin/Pages/ThemeSettings.aspx")
            Dim custom As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "web", "WFResources", "Themes", "styles", "custom.min.css")
            If IO.File.Exists(custom) Then IO.File.Delete(custom)
            Dim b As Browser = New Browser(NewLoginWithPassword()).Open("WFAdmin/Pages/ThemeSettings.aspx")
            ' the page's list of themes offers the custom theme, compiled from public.less with the portal's colour
            Assert.Contains("header{background-color:#12364A;color:#fff}", IO.File.ReadAllText(custom))
            ' the administration master asks the licence (HasAdminAccess), and none is installed
            Assert.EndsWith("AccessDenied.htm", b.Answer.Location)
        End Sub

        <Fact>
        Public Sub ThemeStylesServeThePortalsTheme()
            Dim styles As String = FetchText("theme/styles", NewLoginWithPassword())
            Assert.StartsWith("body{margin:0;", styles)
            Assert.Contains(".theme-bg{background-color:#12364A}", styles)
        End Sub

        <Fact>
        Public Sub ThemeScriptsBundleJQueryAndTheSitesScripts()
            Dim scripts As String = FetchText("theme/scripts", NewLoginWithPassword())
            Assert.StartsWith("/*! jQuery v3", scripts)
            Assert.Contains("function postBackHiddenField", scripts)
        End Sub

        <Fact>
        Public Sub MobileStylesAndManifestCarryTheMobileConfigurationsColour()
            NewRequest()
            Dim before As MobileConfig = MobileConfigService.GetConfig()
            Dim config As MobileConfig = MobileConfigService.GetConfig()
            config.Theme.First(Function(p) p.Name = "Theme").Value = "#A1B2C3"
            MobileConfigService.Save(config)
            Try
                Assert.Contains("header, body.pwa .app-menu h2 { background-color: #A1B2C3;", FetchText("mobile/styles"))
                Assert.Contains("""theme_color"":""#A1B2C3""", FetchText("mobile/manifest"))
            Finally
                NewRequest()
                MobileConfigService.Save(before)
            End Try
        End Sub

        <Fact>
        Public Sub MobileIconIsThePng()
            Dim contentType As String = Nothing
            Dim icon As Byte() = Fetch("mobile/icon/192", contentType:=contentType)
            Assert.Equal("image/png", contentType)
            Assert.Equal({&H89, &H50, &H4E, &H47}, icon.Take(4).Select(Function(x) CInt(x)).ToArray())
        End Sub

    End Class

End Namespace
