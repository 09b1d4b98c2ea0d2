' Drives the base modules' editing pages with a `Browser` that fills fields, uploads files and
' clicks buttons, then checks the result through the list, window, calendar file or management
' call that reads the saved data. `Q` builds the encrypted query strings that the content modules'
' pages take. `NewContent` places a content and its configuration on the home page before any
' content module's page is opened, because those pages take its id as `ID`. `RowKey` reads from a
' list's markup the encrypted key that a row hands its dialog, and an edit dialog is then reopened
' with that key. Each test runs inside its own `Licence.Grant` block, which ends when the test
' does.
Imports System.Text.RegularExpressions
Imports System.Web
Imports Xunit
Imports Enc = DrataVia.Library.Encryption
Imports Modules = DrataVia.ValdaRex.BaseModules.Management
Imports PortalMng = DrataVia.ValdaRex.Management

Namespace Portal

    ''' <summary>
    ''' The base modules' editing pages that the lists and modules of DrataVia.ValdaRex.BaseModules.UI open: the news sections and
    ''' items, polls, classified ads, events and feedback subjects, added and edited through their markup as the site
    ''' compiles it (tests/Site.vb), behind the licence by the test's own call, by a user of the site's
    ''' administrators; what they saved is then shown by the list, window or file that reads it.
    ''' </summary>
    Public Class ModulePagesTests
        Inherits UsersTest

        ' The modules' GUIDs (ModuleGUID): the feature their licence is asked for, and how the portal finds them.
        Private Const ClassifiedsModule As String = "5C2DDA58-148B-45D8-90CD-1F75015CC2D8"
        Private Const EventsModule As String = "22298063-DDCC-42C1-95B3-953B92B85B48"
        Private Const FeedbackModule As String = "56C0EF18-CE76-4a8d-A17D-88D88C85F7EB"

        ''' <summary>
        ''' Takes name and value pairs in turn, so it needs an even count of arguments: `Q("ID", 7,
        ''' "PAGEID", 1)` gives `ID=` with 7 encrypted, then `&amp;PAGEID=` with 1 encrypted.
        ''' </summary>
        Private Shared Function Q(ParamArray pairs As Object()) As String
            Dim parts As New List(Of String)
            For i As Integer = 0 To pairs.Length - 1 Step 2
                ' Each value goes through `CInt` before `EncNumber`, so it must be numeric;
                ' URL-encoding keeps the encrypted text whole inside the query string.
                parts.Add(pairs(i) & "=" & HttpUtility.UrlEncode(Enc.EncNumber(CInt(pairs(i + 1)))))
            Next
            Return String.Join("&", parts)
        End Function

        ''' <summary>
        ''' A new content of the module on the home page (page 1), as the page editor adds one (DrataVia.ValdaRex.Controls' Container.AddContent):
        ''' the content and its configuration, with its own editors (none: the page's).
        ''' </summary>
        Private Shared Function NewContent(moduleGuid As String, Optional editors As String = "") As Integer
            NewRequest()
            ' The content is unpublished on page 1, and its module id is looked up by GUID, so the
            ' module must already be registered with the portal.
            Dim content As New DrataVia.ValdaRex.ValueObjects.Content With {.PageId = 1, .ModuleId = PortalMng.Modules.GetByGuid(moduleGuid).Id, .Published = False}
            PortalMng.Content.Create(content)
            ' The configuration takes the first container that `Container.List` returns and skips
            ' approval; `editors` goes straight into `Editors`, so `"-1"` limits editing as the
            ' access test needs.
            PortalMng.Content.Config.Create(New DrataVia.ValdaRex.ValueObjects.ContentConfig With {
                .BgColor = "", .BorderColor = "", .BypassApproval = True, .ContainerId = CType(PortalMng.Container.List()(0), DrataVia.ValdaRex.ValueObjects.Container).Id,
                .Editors = editors, .Order = 1, .ParentArea = "", .Readers = "", .ContentIndex = "", .ShowinPrintMode = True, .Title = "module",
                .Height = "auto", .Width = "100%", .ContentArea = "content", .ContentId = content.Id, .ContentInfo = content})
            ' This id is what `Q` later passes as `ID`, and what the module's `List` calls are
            ' filtered by.
            Return content.Id
        End Function

        ''' <summary>The encrypted id that a list's row hands its dialog (the row showing the text).</summary>
        Private Shared Function RowKey(b As Browser, text As String) As String
            ' Group 1 is the value that the row's attributes assign to `MySelectedItem`, with its
            ' quotes HTML-encoded as `&#39;`; the text must then close a tag inside the same row,
            ' because the lookahead stops at `</tr>`, and `Singleline` lets the row span lines.
            Dim row = Regex.Match(b.Html, "<tr[^>]*MySelectedItem = &#39;([^&]*)&#39;[^>]*>(?:(?!</tr>).)*>" & Regex.Escape(text) & "<", RegexOptions.Singleline)
            ' Fails here and names the text, so that no later step runs on an empty key.
            Assert.True(row.Success, "no row " & text)
            Return row.Groups(1).Value
        End Function

        ''' <summary>A tiny PNG image.</summary>
        Private Shared ReadOnly Png As Byte() = Convert.FromBase64String("iVBORw0KGgoAAAANSUhEUgAAAAEAAAABCAYAAAAfFcSJAAAADUlEQVR42mP8z8BQDwAEhQGAhKmMIQAAAABJRU5ErkJggg==")

        <Fact>
        Public Sub EditoriaEditAddsAndRenamesASectionThatEditoriaLists()
            Using Licence.Grant(Features.Administration, Features.News)
                Dim b = AdminScreensTests.NewAdmin()
                Dim name As String = NewLogin("Section")
                ' With no `Id` in its query, the dialog adds a new section.
                b.Open("WFAdmin/Modules/CentralNoticias/EditoriaEdit.aspx").Set("txtnome", name).Click("btnok")
                Assert.Contains("CloseAndRebind();", b.Html)
                b.Open("WFAdmin/Modules/CentralNoticias/Editoria.aspx")
                Assert.Single(AdminScreensTests.Rows(b), Function(r) r.Contains(">" & name & "<"))

                ' the list opens its dialog with the row's id
                b.Open("WFAdmin/Modules/CentralNoticias/EditoriaEdit.aspx", "Id=" & HttpUtility.UrlEncode(RowKey(b, name)))
                Assert.Equal(name, b.Field("txtnome"))
                b.Set("txtnome", name & " 2").Click("btnok")
                Assert.Contains("CloseAndRebind();", b.Html)
                b.Open("WFAdmin/Modules/CentralNoticias/Editoria.aspx")
                ' Exactly one row now carries the new name, and it is reached through the same key
                ' as before.
                Assert.Single(AdminScreensTests.Rows(b), Function(r) r.Contains(">" & name & " 2<"))
            End Using
        End Sub

        <Fact>
        Public Sub NoticiaEditAddsANewsItemOfASectionThatNoticiaLists()
            Using Licence.Grant(Features.Administration, Features.News)
                Dim b = AdminScreensTests.NewAdmin()
                Dim sectionName As String = NewLogin("Section")
                b.Open("WFAdmin/Modules/CentralNoticias/EditoriaEdit.aspx").Set("txtnome", sectionName).Click("btnok")
                ' `DecNumber` turns the row's key back into the section number that the search
                ' list and the checked box both use.
                Dim sectionId As Integer = Enc.DecNumber(RowKey(b.Open("WFAdmin/Modules/CentralNoticias/Editoria.aspx"), sectionName))

                Dim title As String = NewLogin("Headline")
                b.Open("WFAdmin/Modules/CentralNoticias/NoticiaEdit.aspx")
                ' the section's box among those of the sections the user edits
                Dim box = Regex.Match(b.Html, "name=""([^""]*lsteditorias\$\d+)"" value=""(\d+)"" /><label[^>]*>" & sectionName & "<")
                Assert.True(box.Success)
                b.Set("txttitulo", title).Set("txtsubtitulo", "The details").Set("radconteudo", Uri.EscapeDataString("<p>Body of the news</p>"))
                ' Posting the box's value under its name checks it, and the lead image is uploaded
                ' in the same save.
                b.Set(box.Groups(1).Value, box.Groups(2).Value).Upload("fupimgolho", "lead.png", Png).Click("btnok")
                Assert.Contains("CloseAndRebind();", b.Html)

                ' Searching by both section and title leaves a single row even when earlier tests
                ' left other items.
                b.Open("WFAdmin/Modules/CentralNoticias/Noticia.aspx").Set("ddlEditoriasSearch", sectionId.ToString()).Set("txtTitleSearch", title).Click("btnbuscar")
                Dim row As String = Assert.Single(AdminScreensTests.Rows(b))
                Assert.Contains(">" & title & "<", row)
                Assert.Contains(sectionName, row)

                ' the list opens its dialog on the item: its text, and its image in the item's folder
                b.Open("WFAdmin/Modules/CentralNoticias/NoticiaEdit.aspx", "Id=" & HttpUtility.UrlEncode(RowKey(b, title)))
                Assert.Equal(title, b.Field("txttitulo"))
                ' The field holds the HTML escaped as the editor posts it, so it is unescaped
                ' before the comparison.
                Assert.Equal("<p>Body of the news</p>", Uri.UnescapeDataString(b.Field("radconteudo")))
                Assert.Matches("checked=""checked"" value=""" & sectionId & """ />", b.Html)
                ' The link's `href` is rooted at the site, so its path without the leading slash
                ' is joined to `SiteHost.WebFolder` to find the stored file.
                Dim image = Regex.Match(b.Html, "<a id=""[^""]*lnkimgolho"" href=""/([^""]*)""[^>]*>lead.png</a>")
                Assert.True(image.Success)
                Assert.True(IO.File.Exists(IO.Path.Combine(SiteHost.WebFolder, image.Groups(1).Value)))
            End Using
        End Sub

        <Fact>
        Public Sub PollEditMakesAPollWithItsAnswersThatPollLists()
            Using Licence.Grant(Features.Administration)
                Dim login As String = Nothing
                ' The login is kept so that a second `Browser` of the same user can open the
                ' dialog while `b` stays on the list page.
                Dim b = AdminScreensTests.NewAdmin(login:=login).Open("WFAdmin/Modules/Poll/Poll.aspx")
                ' the area as a site with one portal offers it; Add (ShowNewForm) opens the dialog on the area searched
                AdminScreensTests.PickAreaOfTheFirstPortal(b)
                b.Click("btnbuscar")
                ' After the search, the hidden `AreaId` field holds the area's key, which the
                ' dialog takes as `AREAID`.
                Dim areaKey As String = b.Field("AreaId")
                Dim dialog = New Browser(login).Open("WFAdmin/Modules/Poll/PollEdit.aspx", "AREAID=" & areaKey).Set("ddlgraphtype", "1")
                ' a poll without its question is refused
                dialog.Click("btnok")
                ' Without a question the dialog stays open and sends no closing script.
                Assert.DoesNotContain("CloseAndRebind();", dialog.Html)
                Dim question As String = NewLogin("Lunch? ")
                dialog.Set("txtquestion", question)
                dialog.Set("txtanswer", "Yes").Click("btnaddanswer")
                dialog.Set("txtanswer", "No").Click("btnaddanswer")
                dialog.Set("txtanswer", "Maybe").Click("btnaddanswer")
                Assert.Contains("<td>Maybe</td>", dialog.Html)
                ' an answer's delete link
                Dim maybe = Regex.Match(dialog.Html, "<td>Maybe</td><td>0</td><td><a id=""[^""]*"" href=""javascript:__doPostBack\(&#39;([^&]*)&#39;")
                dialog.PostBack(maybe.Groups(1).Value)
                Assert.DoesNotContain("<td>Maybe</td>", dialog.Html)
                dialog.Click("btnok")
                Assert.Contains("CloseAndRebind();", dialog.Html)

                ' the dialog's close has the list rebind (refreshGrid)
                b.Change("PostBackHidden", "1")
                Assert.Single(AdminScreensTests.Rows(b), Function(r) r.Contains(question))

                ' the list opens its dialog on the poll, with the answers kept
                b.Open("WFAdmin/Modules/Poll/PollEdit.aspx", "AREAID=" & areaKey & "&Id=" & HttpUtility.UrlEncode(RowKey(b, question)))
                Assert.Equal(question, b.Field("txtquestion"))
                Assert.Equal("1", b.Field("ddlgraphtype"))
                ' Only `Yes` and `No` remain, in the order they were added.
                Assert.Equal({"Yes", "No"}, Regex.Matches(b.Html, "<tr>\s*<td>([^<]*)</td><td>0</td>").Cast(Of Match).Select(Function(m) m.Groups(1).Value).ToArray())
            End Using
        End Sub

        <Fact>
        Public Sub ClassifiedsAddsAnAdWithImagesThatClassifiedsDetailShows()
            Using Licence.Grant(ClassifiedsModule)
                Dim content As Integer = NewContent(ClassifiedsModule)
                Dim b = AdminScreensTests.NewAdmin()
                ' opened as the module's frame on its portal page opens it
                b.Open("WFContent/Modules/Classifieds/Classifieds.aspx", Q("ID", content, "PAGEID", 1))
                b.Set("txttitle", "Bicycle").Set("txtdescription", "Red, 21 gears").Set("txtusername", "Ann").Set("txtuseremail", "ann@example.test").Set("txtprice", "120")
                ' an image added to the new ad stores it first
                b.Upload("fupnewimage", "side.png", Png).Click("btnaddimage")
                b.Upload("fupnewimage", "back.png", Png).Click("btnaddimage")
                ' The delete link follows the `back.png` link in the same row, and its postback
                ' removes only that image.
                Dim back = Regex.Match(b.Html, "/back.png</a></td><td><a id=""[^""]*"" href=""javascript:__doPostBack\(&#39;([^&]*)&#39;")
                Assert.True(back.Success)
                b.PostBack(back.Groups(1).Value)
                Assert.Contains("/side.png</a>", b.Html)
                Assert.DoesNotContain("/back.png</a>", b.Html)
                b.Upload("fupthumbnail", "small.png", Png).Click("btnok")
                Assert.Contains("w.location.href = w.location.href;", b.Html)

                Dim ad = Assert.Single(Modules.Classifieds.List(content, 0, 0))
                Assert.Equal("Bicycle", ad.Title)
                ' The thumbnail lies under `thumbs` in a folder named by the ad's id, for example
                ' `CLASSIFIED_12/thumbs/small.png`.
                Assert.Equal(String.Format("CLASSIFIED_{0}/thumbs/small.png", ad.Id), ad.Thumbnail)

                ' the module's title link opens the ad's window
                b.Open("WFContent/Modules/Classifieds/ClassifiedsDetail.aspx", Q("ITEMID", ad.Id, "PAGEID", 1))
                Assert.Contains("Bicycle", b.Text)
                Assert.Contains("Red, 21 gears", b.Text)
                Assert.Contains("href=""mailto:ann@example.test""", b.Html)
                ' Exactly one image tag points into the ad's folder: `side.png`. The deleted
                ' `back.png` is gone and the thumbnail is not drawn here.
                Assert.Equal({"CLASSIFIED_" & ad.Id & "/side.png"}, Regex.Matches(b.Html, "<img src=""/[^""]*/(CLASSIFIED_[^""]*)""").Cast(Of Match).Select(Function(m) m.Groups(1).Value).ToArray())
            End Using
        End Sub

        <Fact>
        Public Sub EventSavesAnEventThatItsCalendarLinkDownloads()
            Using Licence.Grant(EventsModule)
                Dim content As Integer = NewContent(EventsModule)
                Dim b = AdminScreensTests.NewAdmin()
                Dim begins As New Date(2031, 6, 20, 18, 30, 0), ends As New Date(2031, 6, 20, 22, 0, 0)
                b.Open("WFContent/Modules/Events/Event.aspx", Q("ID", content, "PAGEID", 1))
                ' The date fields take `yyyy-MM-dd HH:mm`, so `begins` is posted as `2031-06-20
                ' 18:30`.
                b.Set("txttitle", "Summer fair").Set("dtbegin", begins.ToString("yyyy-MM-dd HH:mm")).Set("dtend", ends.ToString("yyyy-MM-dd HH:mm"))
                b.Set("txtlocal", "Main square").Set("txtdescription", "Stalls, music").Click("btnok")
                Assert.Contains("w.location.href = w.location.href;", b.Html)
                Dim saved = Assert.Single(Modules.Events.List(content))
                Assert.Equal(begins, saved.BeginDate.Value)

                ' the module's link, relative to the portal page: in the page's folder
                NewRequest()
                Dim page = PortalMng.PortalPage.GetInfo(1)
                ' The link is relative to the portal page, so the address is made of the portal's
                ' alias and the area's alias; `EID` carries the encrypted event id.
                b.Open(page.Area.Portal.Alias & "/" & page.Area.Alias & "/AddEventOutlook.aspx", "EID=" & HttpUtility.UrlEncode(Enc.EncNumber(saved.Id)))
                Assert.Equal(200, b.Answer.Status)
                Assert.StartsWith("BEGIN:VCALENDAR" & vbCrLf, b.Html)
                Assert.Contains("SUMMARY:Summer fair" & vbCrLf, b.Html)
                ' Times are written in UTC with a `Z` suffix: on a machine at UTC-3, 18:30 local
                ' becomes `20310620T213000Z`.
                Assert.Contains("DTSTART:" & begins.ToUniversalTime().ToString("yyyyMMdd\THHmmss\Z") & vbCrLf, b.Html)
                Assert.Contains("DTEND:" & ends.ToUniversalTime().ToString("yyyyMMdd\THHmmss\Z") & vbCrLf, b.Html)
                ' The comma in the description is escaped with a backslash, as iCalendar text
                ' needs.
                Assert.Contains("DESCRIPTION:Stalls\, music" & vbCrLf, b.Html)
            End Using
        End Sub

        <Fact>
        Public Sub FeedbackAddsAndEditsASubjectOfTheModule()
            Using Licence.Grant(FeedbackModule)
                Dim content As Integer = NewContent(FeedbackModule)
                Dim b = AdminScreensTests.NewAdmin()
                b.Open("WFContent/Modules/feedback/Feedback.aspx", Q("ID", content, "PAGEID", 1))
                b.Set("txtsubject", "Opening hours").Set("txtemail", "desk@example.test").Click("btnok")
                Assert.Contains("w.location.href = w.location.href;", b.Html)
                Dim subject = Assert.Single(Modules.Feedback.List(content))

                ' the module's edit link
                b.Open("WFContent/Modules/feedback/Feedback.aspx", Q("ID", content, "PAGEID", 1, "ITEMID", subject.Id))
                Assert.Equal("desk@example.test", b.Field("txtemail"))
                b.Set("txtemail", "front@example.test").Click("btnok")
                Assert.Contains("w.location.href = w.location.href;", b.Html)
                b.Open("WFContent/Modules/feedback/Feedback.aspx", Q("ID", content, "PAGEID", 1, "ITEMID", subject.Id))
                ' The subject is unchanged although only the e-mail was posted again.
                Assert.Equal("Opening hours", b.Field("txtsubject"))
                Assert.Equal("front@example.test", b.Field("txtemail"))
            End Using
        End Sub

        <Fact>
        Public Sub TheModulesEditPagesAdmitTheContentsEditorsOnly()
            Using Licence.Grant(EventsModule)
                ' a content that the site's administrators (-1) edit
                Dim content As Integer = NewContent(EventsModule, "-1")
                Dim login As String = NewLogin("member")
                CreateUser(login, "Secret#123")
                Dim member As New Browser(login)
                member.Open("WFContent/Modules/Events/Event.aspx", Q("ID", content, "PAGEID", 1))
                ' A user who is not among the editors is redirected to the access-denied page
                ' instead of being shown the form.
                Assert.Equal("/AccessDenied.htm", member.Answer.Location)

                Dim admin = AdminScreensTests.NewAdmin().Open("WFContent/Modules/Events/Event.aspx", Q("ID", content, "PAGEID", 1))
                ' The administrator gets no redirect and an empty form for a new event.
                Assert.Null(admin.Answer.Location)
                Assert.Equal("", admin.Field("txttitle"))
            End Using
        End Sub

    End Class

End Namespace
