Imports System.Net
Imports System.Text.RegularExpressions
Imports DrataVia.WFWorkflow.Objects
Imports Xunit
Imports MobileConfigService = DrataVia.WFWorkflow.Services.MobileConfig

Namespace Portal

    ''' <summary>
    ''' The theme's and the mobile app's bundles (DrataVia.ValdaRex.UI's ThemeController, DrataVia.WFWorkflow.UI's PWAController, on the dotless stand-in), as the
    ''' site serves them over HTTP (tests/Site.vb's Listen), and the Theme Settings page through its markup.
    ''' </summary>
    Public Class ThemeTests
        Inherits UsersTest

        ''' <summary>What the site answers at the path over HTTP, with a user's credentials when one is given.</summary>
        Private Shared Function Fetch(path As String, Optional login As String = Nothing, Optional ByRef contentType As String = Nothing, Optional site As SiteHost = Nothing) As Byte()
            Dim port As Integer = If(site, SiteHost.Current).Listen()
            Using client As New WebClient()
                If login IsNot Nothing Then client.Headers(HttpRequestHeader.Authorization) = "Basic " & Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(login & ":Secret#123"))
                Dim answer As Byte() = client.DownloadData("http://127.0.0.1:" & port & "/" & path)
                contentType = client.ResponseHeaders(HttpResponseHeader.ContentType)
                Return answer
            End Using
        End Function

        Private Shared Function FetchText(path As String, Optional login As String = Nothing, Optional site As SiteHost = Nothing) As String
            Return Text.Encoding.UTF8.GetString(Fetch(path, login, site:=site))
        End Function

        Private Shared Function NewLoginWithPassword() As String
            Dim login As String = NewLogin("thm")
            CreateUser(login, "Secret#123")
            Return login
        End Function

        <Fact>
        Public Sub ThemeSettingsColourShowsInTheStylesThatAPortalPageLinks()
            ' a second application over the site's files (through a link, so that it compiles apart): the styles stay
            ' cached until their files change, which this host's file watchers (switched off) don't tell, and the other
            ' tests serve them first
            Dim link As String = IO.Path.Combine(IO.Path.GetTempPath(), "theme-site")
            Process.Start("ln", "-sfn """ & IO.Path.GetFullPath(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "web")) & """ """ & link & """").WaitForExit()
            Dim site As SiteHost = SiteHost.Over(link)
            Dim login As String = NewAdministrator("thm")
            Using Licence.GrantOn({site}, Features.Administration)
                Dim b As Browser = New Browser(login, site).Open("WFAdmin/Pages/ThemeSettings.aspx")
                ' the custom theme, compiled from public.less with the portal's colour, is offered
                Assert.Contains("<option value=""custom.min.css"" style=""background-color:#12364A"">Custom</option>", b.Html)
                Try
                    b.Set("lstthemes", "custom.min.css").Set("cpkcustomtheme", "#A1B2C3").Click("btnok")
                    Assert.Contains(" class=""success""", b.Html)
                    ' a portal page links the theme's styles, which carry the colour
                    Dim page As String = New Browser(login, site).Open("site/Home/home.ashx").Html
                    Dim linked = Regex.Matches(page, "<link rel=""stylesheet"" type=""text/css"" href=""/([^""]+)""").Cast(Of Match)().Select(Function(m) m.Groups(1).Value).ToList()
                    Assert.Contains("theme/styles", linked)
                    Assert.Contains(".theme-bg{background-color:#A1B2C3}", String.Concat(linked.Select(Function(href) FetchText(href, login, site))))
                Finally
                    b.Set("lstthemes", "").Set("cpkcustomtheme", "#12364A").Click("btnok")
                End Try
            End Using
        End Sub

        <Fact>
        Public Sub AVisitorsPageLinksTheThemeWhichRefusesItWithoutALoginChallenge()
            Dim page As String
            Using Licence.Grant(Features.Administration)
                page = New Browser().Open("site/Home/home.ashx").Html
            End Using
            Dim linked = Regex.Matches(page, "(?:href|src)=""/(theme/[^""]+)""").Cast(Of Match)().Select(Function(m) m.Groups(1).Value).ToList()
            Assert.Equal({"theme/styles", "theme/html5", "theme/scripts"}, linked)
            ' refused to a visitor, and the browser is not made to ask for a login
            For Each href In linked
                Assert.Null(Refused(href).Headers(HttpResponseHeader.WwwAuthenticate))
            Next
            ' the Web API's Basic login keeps its challenge
            Assert.Equal("Basic", Refused("api/auth").Headers(HttpResponseHeader.WwwAuthenticate))
        End Sub

        ''' <summary>The site's answer to a request without credentials, which it refuses (401).</summary>
        Private Shared Function Refused(path As String) As HttpWebResponse
            Dim answer As HttpWebResponse = CType(Assert.Throws(Of WebException)(Sub() Fetch(path)).Response, HttpWebResponse)
            Assert.Equal(HttpStatusCode.Unauthorized, answer.StatusCode)
            Return answer
        End Function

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
            Assert.Contains("window.postBackHiddenField = ", scripts)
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
        Public Sub MobileScriptsHoldTheAboutTextAsAJavaScriptString()
            Dim scripts As String = FetchText("mobile/scripts")
            Dim texts As String = scripts.Substring(scripts.IndexOf("LorvavexLight.translations = {"))
            Dim key As Match = Regex.Match(texts, "[{,]\s*about: ")
            Assert.True(key.Success)
            ' the string literal after the key, read as a script reads it: its value, and the entry ends where it does
            Using reader As New Newtonsoft.Json.JsonTextReader(New IO.StringReader(texts.Substring(key.Index + key.Length)))
                Assert.True(reader.Read())
                Assert.Equal(Newtonsoft.Json.JsonToken.String, reader.TokenType)
                Assert.Equal("About ""Lorvavex""", reader.Value)
                Assert.Contains(texts(key.Index + key.Length + reader.LinePosition).ToString(), ",}")
            End Using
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
