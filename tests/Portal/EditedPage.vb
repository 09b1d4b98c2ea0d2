Imports System.Text.RegularExpressions
Imports Xunit
Imports Enc = DrataVia.Library.Encryption
Imports RequestAction = DrataVia.ValdaRex.ValueObjects.RequestSettings.RequestAction
Imports Management = DrataVia.ValdaRex.Management

Namespace Portal

    ''' <summary>
    ''' A new page of a new area, built in the page editor (the page's address with ACTION DisplayPageEditor) by its
    ''' editor, an administrator of the site: each module inserted from the editor's tool bar, and the page published
    ''' with its Publish button, whose hidden frame requests the page with the action that publishes and ends the
    ''' publication, as the editor's browser does. A visitor then opens the page's address. The caller begins behind
    ''' the licence (Licence.Grant) with the modules' features.
    ''' </summary>
    Friend Class EditedPage

        Public ReadOnly Editor As Browser
        Public ReadOnly Info As DrataVia.ValdaRex.ValueObjects.PortalPage
        Public ReadOnly UserId As Integer
        Public ReadOnly Login As String
        ''' <summary>The page's address, relative to the site's root (portal/area/page.ashx).</summary>
        Public ReadOnly Path As String

        Public Sub New(title As String)
            Editor = AdminScreensTests.NewAdmin(UserId, Login)
            Info = AdminScreensTests.NewPage(Editor, title, "u" & UserId & ";")
            Path = New Uri(Management.PortalPage.GetURL(Info.Id)).AbsolutePath.TrimStart("/"c)
            OpenEditor()
        End Sub

        Public Function OpenEditor() As Browser
            Return Editor.Open(Path, "ACTION=" & Enc.EncNumber(RequestAction.DisplayPageEditor))
        End Function

        ''' <summary>Inserts the module (its name in the tool bar's list) into the zone; returns the new content's id.</summary>
        Public Function Insert(moduleName As String, Optional title As String = "", Optional zone As String = "DZMain") As Integer
            Dim before = Loaders()
            Dim entry As Match = Regex.Match(Editor.Html, "<option[^>]*value=""(\d+)"">" & Regex.Escape(moduleName) & "</option>")
            Assert.True(entry.Success, "the tool bar offers no module " & moduleName)
            Editor.Set("lstmodules", entry.Groups(1).Value).Set("lstareas", zone).Set("txttitle", title).Click("btninsert")
            Return Assert.Single(Loaders().Except(before))
        End Function

        ''' <summary>The contents the editor shows (its LOADER_id blocks).</summary>
        Private Function Loaders() As IEnumerable(Of Integer)
            Return Regex.Matches(Editor.Html, "id=""[^""]*LOADER_(\d+)""").Cast(Of Match).Select(Function(m) CInt(m.Groups(1).Value)).ToList()
        End Function

        ''' <summary>The content's settings (WFContent/Modules/ModuleMetaData.aspx), opened as the content's settings button in the editor opens it.</summary>
        Public Function OpenSettings(content As Integer) As Browser
            Dim param As Match = Regex.Match(OpenEditor().Html, "id=""LOADER_" & content & """[^>]* URLParam=""([^""]*)""")
            Assert.True(param.Success, "the editor shows no content " & content)
            Return Editor.Open("WFContent/Modules/ModuleMetaData.aspx", Net.WebUtility.HtmlDecode(param.Groups(1).Value))
        End Function

        ''' <summary>The content's configuration page (the module's ConfigPage, under WFContent/Modules), opened as its Configuration button in the editor opens it.</summary>
        Public Function OpenConfiguration(content As Integer, configPage As String) As Browser
            Dim param As Match = Regex.Match(OpenEditor().Html, "id=""LOADER_" & content & """[^>]* URLParam=""([^""]*)""")
            Assert.True(param.Success, "the editor shows no content " & content)
            Return Editor.Open("WFContent/Modules/" & configPage, Net.WebUtility.HtmlDecode(param.Groups(1).Value))
        End Function

        ''' <summary>Clicks Publish and requests the page as the editor's hidden frame asks it; returns the editor's text as Publish answered it.</summary>
        Public Function Publish() As String
            Dim answer As String = OpenEditor().Click("btnpublish").Text
            Dim frame As Match = Regex.Match(Editor.Html, "<iframe[^>]*src=""[^""?]*" & Regex.Escape(IO.Path.GetFileName(Path)) & "\?ACTION=([^""]+)""")
            Assert.True(frame.Success, "Publish requests no page")
            Editor.Open(Path, "ACTION=" & frame.Groups(1).Value)
            Return answer
        End Function

        ''' <summary>The published page as a visitor opens it (signed in with the login given, or anonymous).</summary>
        Public Function Visit(Optional visitor As String = Nothing) As Browser
            Return New Browser(visitor).Open(Path)
        End Function

        ''' <summary>
        ''' Runs the action with page export on (the site's configuration, WFAdmin/Management/Configuration.aspx), as the
        ''' setup leaves a new site: a published page is then written as an .aspx that shows its modules (without export
        ''' the page's zones are parsed by Page.ParseControl, which compiles nothing on Mono); then turns it off again.
        ''' The site's caches are cleared first (AdminScreensTests.SyncCache), so that what the test's domain saved through
        ''' the management code reaches the page's modules.
        ''' </summary>
        Public Shared Sub WithPageExport(admin As Browser, action As Action)
            admin.Open("WFAdmin/Management/Configuration.aspx").Set("chkexport", "on").Click("btnok")
            AdminScreensTests.SyncCache()
            Assert.Equal("on", admin.Open("WFAdmin/Management/Configuration.aspx").Field("chkexport"))
            Try
                action()
            Finally
                admin.Open("WFAdmin/Management/Configuration.aspx").Uncheck("chkexport").Click("btnok")
            End Try
        End Sub

    End Class

End Namespace
