' Drives the content modules end to end through the portal, as a visitor's browser would. Each
' test licenses the modules it needs and inserts them into a new page in the editor; Insert
' returns the new content id. It then stores each module's content, either through the management
' classes keyed by that id or by posting the module's settings and configuration screens. Inside
' EditedPage.WithPageExport it publishes the page, visits it with a Browser and matches fragments
' of the returned HTML. Content ids reappear in the rendered control ids (CONTAINER_id_id_...),
' and NewLogin gives names, titles and users that no earlier run shares.
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Web.Security
Imports DrataVia.AccessManagement.RoleManager
Imports Xunit
Imports Management = DrataVia.ValdaRex.BaseModules.Management
Imports ValueObjects = DrataVia.ValdaRex.BaseModules.ValueObjects

Namespace Portal

    ''' <summary>
    ''' The content modules of DrataVia.ValdaRex.BaseModules.UI on a portal page, as a visitor sees them: each inserted into a new page in the page
    ''' editor (EditedPage) behind the licence of its module (and feature), its content saved by the management code
    ''' (as its configure page saves it) or through its own configuration and settings screens, the page published and
    ''' visited. Related modules share a page; each module's content is asserted.
    ''' </summary>
    Public Class ContentModulesTests
        Inherits UsersTest

        ''' <summary>
        ''' Each constant is the module id that Licensed takes to license one module; the tests use
        ''' them only as opaque keys.
        ''' </summary>
        Private Const BirthdaysModule As String = "94D89985-C340-4820-B2DF-3DC8DDABF826"
        Private Const PhoneBookModule As String = "7C44DDE3-8893-436f-BBBF-1F88307174CD"
        Private Const DynamicRolesModule As String = "47689448-FCF2-46D9-91EC-26BD6F9D29DA"
        Private Const UserAvatarModule As String = "5B5E4308-19B6-4485-8AA8-625FCA0309C6"
        Private Const EventsModule As String = "22298063-DDCC-42C1-95B3-953B92B85B48"
        Private Const ClassifiedsModule As String = "5C2DDA58-148B-45D8-90CD-1F75015CC2D8"
        Private Const FeedbackModule As String = "56C0EF18-CE76-4a8d-A17D-88D88C85F7EB"
        Private Const PollModule As String = "CC7ED58F-8D8F-46e4-8525-07A395DD9057"
        Private Const NewsListModule As String = "2DD09622-6CA3-4ae7-8833-225066C60735"
        Private Const HeadlinesModule As String = "88F6B71F-B526-47a7-A99D-8A6C8A22FF9F"
        Private Const NewsBannerModule As String = "26A0A56A-BAE6-45d2-A1F1-BD160B67010B"
        Private Const HeadlineScrollModule As String = "849FE664-1C65-46e0-81C1-6471AE2C218F"
        Private Const NewsReaderModule As String = "326B0A6C-DDBE-4eda-9670-C3C1DCF574F6"
        Private Const HtmlViewModule As String = "B05473C3-6DE0-4d81-9E81-F4E90E947E26"
        Private Const HeirModule As String = "2C302F8B-DB33-436c-9AF1-1DD00E9725C1"
        Private Const WindowModule As String = "A7979F07-E0B2-40b7-9894-79C9A473BD1F"
        Private Const PopupModule As String = "BBAE510E-6E3B-4df2-A81A-559275039C17"
        Private Const DividerModule As String = "0E818774-9CA7-4673-8E97-FAC8CE9D7A80"
        Private Const ContextInfoModule As String = "B51EABFA-5384-44a8-A9E7-7758853A43D0"
        Private Const MenuModule As String = "7F364369-12B2-4E36-AAD3-7DA889FB9D07"
        Private Const LoginModule As String = "BE635139-7383-4ba1-AF27-1FC018543B4A"
        Private Const SlideShowModule As String = "01AE28B6-FB4D-4888-AAD0-CF4BE25EEB48"
        Private Const FilesModule As String = "59889CA0-02AA-404a-9B3C-626FB8811F91"
        Private Const RedirectModule As String = "3AA82997-9C08-4084-B2EC-BCA54CF10E60"

        ''' <summary>A visitor of the site: a new user with the full name given (and a birthday today).</summary>
        Private Shared Function NewVisitor(prefix As String, fullName As String, Optional birthday As Boolean = False) As String
            ' NewLogin gives a login unique to this run. Every visitor shares the password
            ' "Secret#123", which the login tests later type into the login module.
            Dim login As String = NewLogin(prefix)
            CreateUser(login, "Secret#123")
            Dim user = DrataVia.AccessManagement.UserManager.GetUser(login)
            ' Ending the full name with the login makes the displayed name unique, so a pattern
            ' such as "Birthday " plus the login matches only this test's user.
            user.FullName = fullName & " " & login
            ' A birth date exactly 30 years before today has today's day and month, which is what
            ' puts the visitor in today's birthday list.
            If birthday Then user.BirthDate = Today.AddYears(-30)
            DrataVia.AccessManagement.UserManager.UpdateUser(user)
            Return login
        End Function

        <Fact>
        Public Sub PeopleModulesShowTheSitesMembersToAVisitor()
            Licensed(Features.Administration, BirthdaysModule, PhoneBookModule, DynamicRolesModule, UserAvatarModule)
            Dim visitor As String = NewVisitor("bday", "Birthday", birthday:=True)
            ' Two new roles are appended to the visitor by the numeric provider key of the
            ' membership user. The dynamic roles module must then offer both.
            Dim roles = {NewRole(NewLogin("Choir")), NewRole(NewLogin("Band"))}
            RoleManagement.AppendRolestoUser(CInt(Membership.GetUser(visitor).ProviderUserKey), roles.Select(Function(r) r.Id).ToList())

            Dim page As New EditedPage("people")
            ' Insert takes the editor's key for a module type; the four modules share one page.
            page.Insert("birthdates")
            page.Insert("phonebook")
            page.Insert("dynamicroles")
            page.Insert("useravatar")
            EditedPage.WithPageExport(page.Editor,
                Sub()
                    page.Publish()
                    ' Visit with a login shows the page to that signed-in user, because the user
                    ' avatar and the roles depend on who is viewing.
                    Dim b As Browser = page.Visit(visitor)
                    ' today's birthdays, the roles the visitor may act in, the visitor's name
                    Assert.Contains("<td><span>Birthday " & visitor & "</span></td><td><span id=""CONTAINER_", b.Html)
                    Assert.Contains(">" & roles(0).Name & "</option>", b.Html)
                    Assert.Contains(">" & roles(1).Name & "</option>", b.Html)
                    Assert.Contains("<span class=""user"">Birthday " & visitor & "</span>", b.Html)
                    ' the phone book finds a member by name
                    b.Set("txtSearch", visitor).Click("btSearch")
                    Assert.Matches("class=""popup details name""[^>]*>Birthday " & visitor & "</a>", b.Html)
                End Sub)
        End Sub

        <Fact>
        Public Sub ListModulesShowWhatWasSavedForThemToAVisitor()
            Licensed(Features.Administration, EventsModule, ClassifiedsModule, FeedbackModule, PollModule)
            Dim page As New EditedPage("lists")
            ' Each returned content id is the ContentId under which that module's records are
            ' saved below.
            Dim events As Integer = page.Insert("event")
            Dim classifieds As Integer = page.Insert("classifieds")
            Dim feedback As Integer = page.Insert("feedback")
            Dim poll As Integer = page.Insert("poll")
            Management.Events.Create(New ValueObjects.Events With {.ContentId = events, .Title = "Summer fair", .Description = "Stalls and music", .Local = "Main square", .BeginDate = Now.AddDays(3), .EndDate = Now.AddDays(4), .Image = ""})
            Management.Classifieds.Create(New ValueObjects.Classifieds With {.ContentId = classifieds, .Title = "Bicycle", .Description = "Red, 21 gears", .UserName = "Ann", .UserEmail = "ann@example.test", .PublishDate = Now, .Price = 0, .Image = "", .Thumbnail = ""})
            Management.Feedback.Create(New ValueObjects.Feedback With {.ContentId = feedback, .Subject = "Opening hours", .Email = "desk@example.test"})
            Management.Feedback.Create(New ValueObjects.Feedback With {.ContentId = feedback, .Subject = "Lost and found", .Email = "desk@example.test"})
            ' A poll belongs to the page's area rather than to a content. The PollContent
            ' reference created after it is what ties the poll to the poll module on this page.
            ' The empty strings fill in text fields of the records.
            Dim question As New ValueObjects.Poll With {.AreaId = page.Info.Area.Id, .Question = "Coffee or tea?", .Published = True, .GraphType = 1, .Image = "", .Message = "", .Voted = ""}
            question.Answers = New List(Of ValueObjects.PollAnswer) From {
                New ValueObjects.PollAnswer With {.Answer = "Coffee", .Poll = question, .Image = "", .AltText = "", .Message = ""},
                New ValueObjects.PollAnswer With {.Answer = "Tea", .Poll = question, .Image = "", .AltText = "", .Message = ""}}
            Management.Poll.Create(question)
            Management.Poll.Reference.Create(New ValueObjects.PollContent With {.ContentId = poll, .Poll = question})
            EditedPage.WithPageExport(page.Editor,
                Sub()
                    page.Publish()
                    Dim b As Browser = page.Visit()
                    ' the coming events, the ads with their sellers, the subjects to write about, the poll's question
                    Assert.Matches("(?s)>Summer fair</span>.*>Stalls and music</span>.*>Main square</span>", b.Html)
                    Assert.Matches("(?s)>Bicycle</a>.*href=""mailto:ann@example.test"">Ann</a>", b.Html)
                    ' The match is limited to the select whose name ends in lstsubject, so the
                    ' option checks cannot be satisfied by options elsewhere on the page.
                    Dim subjects As String = Regex.Match(b.Html, "(?s)<select name=""[^""]*lstsubject"".*?</select>").Value
                    Assert.Contains(">Opening hours</option>", subjects)
                    Assert.Contains(">Lost and found</option>", subjects)
                    Assert.Matches("(?s)>Coffee or tea\?</span>.*>Coffee</label>.*>Tea</label>", b.Html)
                    ' a visitor votes and sees the count
                    Dim tea As ValueObjects.PollAnswer = question.Answers.Single(Function(a) a.Answer = "Tea")
                    ' The answer's radio value is "SEL_" followed by its id, which Poll.Create
                    ' filled in on the answer objects.
                    b.Set("PollItem", "SEL_" & tea.Id).Click("btnVote")
                    ' One vote out of one gives the chosen answer 1 vote at 100%. The stored count
                    ' is checked as well, so the page's figures are not the only evidence.
                    Assert.Contains("1 [100%]", b.Html)
                    Assert.Equal(1, Management.Poll.GetInfo(question.Id).Answers.Single(Function(a) a.Id = tea.Id).Votes)
                End Sub)
        End Sub

        <Fact>
        Public Sub PollWithoutVotesShowsZeroPercent()
            Licensed(Features.Administration, PollModule)
            Dim page As New EditedPage("poll")
            Dim poll As Integer = page.Insert("poll")
            Dim question As New ValueObjects.Poll With {.AreaId = page.Info.Area.Id, .Question = "Walk or ride?", .Published = True, .GraphType = 1, .Image = "", .Message = "", .Voted = ""}
            question.Answers = New List(Of ValueObjects.PollAnswer) From {
                New ValueObjects.PollAnswer With {.Answer = "Walk", .Poll = question, .Image = "", .AltText = "", .Message = ""},
                New ValueObjects.PollAnswer With {.Answer = "Ride", .Poll = question, .Image = "", .AltText = "", .Message = ""}}
            Management.Poll.Create(question)
            Management.Poll.Reference.Create(New ValueObjects.PollContent With {.ContentId = poll, .Poll = question})
            EditedPage.WithPageExport(page.Editor,
                Sub()
                    page.Publish()
                    ' a visitor votes without picking an answer: the results show no votes, each at 0%
                    Dim b As Browser = page.Visit().Click("btnVote")
                    Assert.DoesNotContain("[NaN%]", b.Html)
                    ' Each of the two answers must show 0 votes at 0%; an unguarded 0/0 would
                    ' render as NaN, which the previous line rules out.
                    Assert.Equal(2, Regex.Matches(b.Html, ">0 \[0%\]</TD>").Count)
                End Sub)
        End Sub

        <Fact>
        Public Sub NewsModulesShowTheNewsAndTheReaderItsText()
            ' The news modules need the News feature in addition to their own module licences.
            Licensed(Features.Administration, Features.News, NewsListModule, HeadlinesModule, NewsBannerModule, HeadlineScrollModule, NewsReaderModule)
            Dim page As New EditedPage("news")
            Dim list As Integer = page.Insert("newslist")
            Dim headlines As Integer = page.Insert("destaques")
            Dim banner As Integer = page.Insert("slbanner")
            Dim scroll As Integer = page.Insert("scrollhdl")
            Dim reader As Integer = page.Insert("newsreader")
            Dim section As New ValueObjects.Editoria With {.Nome = NewLogin("Town"), .Readers = "", .Editors = ""}
            Management.Editoria.Save(section)
            ' The unique title also names the banner image, so the banner pattern can find this
            ' item's picture among those of earlier runs.
            Dim title As String = NewLogin("Fair opens ")
            Dim item As New ValueObjects.Noticia With {.Titulo = title, .Subtitulo = "Stalls on the square", .OlhoNoticia = "Music all day", .Fonte = "Town hall", .Conteudo = "<p class=""body"">Come and see.</p>", .ImgOlho = "fair-small.png", .ImgBanner = title & ".png", .Destaque = True, .Criacao = Now, .Criador = page.UserId, .Readers = "", .Editorias = New List(Of ValueObjects.Editoria) From {section}}
            Management.Noticia.Save(item)
            EditedPage.WithPageExport(page.Editor,
                Sub()
                    page.Publish()
                    Dim b As Browser = page.Visit()
                    ' the news list and the headlines list the news, the banner shows its picture, the scroll its headline
                    Assert.Matches("CONTAINER_" & list & "_" & list & "_dlNews_ctl00_lnktitulo_0"" href=""[^""]*"">" & title & "</a>", b.Html)
                    Assert.Matches("CONTAINER_" & headlines & "_" & headlines & "_dlNews_ctl00_lnktitulo_0"" href=""[^""]*"">" & title & "</a>", b.Html)
                    Assert.Matches("CONTAINER_" & banner & "_" & banner & "_banners_ctl\d+_lnkbanner_\d+"" href=""[^""]*""><img src=""[^""]*/" & title & ".png""", b.Html)
                    Assert.Matches("CONTAINER_" & scroll & "_" & scroll & "_headlines_ctl00_lnktitulo_0"" href=""[^""]*"">" & title & "</a>", b.Html)
                    ' and its title opens the reader, which shows its text
                    Dim link As String = HttpUtility.HtmlDecode(Regex.Match(b.Html, "href=""http://[^/]*/([^""]*)"">" & title & "</a>").Groups(1).Value)
                    ' Open takes the path and the query separately, so the link is split at its
                    ' '?'; this requires the link to carry a query.
                    b.Open(link.Split("?"c)(0), link.Split("?"c)(1))
                    Assert.Contains("CONTAINER_" & reader & "_" & reader & "_lbltitulo"">" & title & "</span>", b.Html)
                    Assert.Contains("<p class=""body"">Come and see.</p>", b.Html)
                End Sub)
        End Sub

        <Fact>
        Public Sub PageModulesShowTheirContentToAVisitor()
            ' Approval is licensed along with Administration and the eight modules. The
            ' last-published module needs no constant of its own.
            Licensed(Features.Administration, Features.Approval, HtmlViewModule, HeirModule, WindowModule, PopupModule, DividerModule, ContextInfoModule, MenuModule, LoginModule)
            Dim page As New EditedPage("parts")
            Dim html As Integer = page.Insert("htmlview")
            Dim heir As Integer = page.Insert("heir")
            Dim window As Integer = page.Insert("window")
            Dim popup As Integer = page.Insert("popup")
            Dim divider As Integer = page.Insert("divider")
            Dim context As Integer = page.Insert("contextinfo")
            Dim menu As Integer = page.Insert("Menu")
            Dim login As Integer = page.Insert("Login")
            Dim lastPublished As Integer = page.Insert("lastpublished")
            Management.HTMLView.Create(New ValueObjects.HtmlView With {.ContentId = html, .Content = "<p class=""hours"">Open 9 to 5</p>"})
            ' The heir inherits the HTML view's content id, which is why the HTML paragraph is
            ' counted twice on the page.
            Management.Heir.Create(New ValueObjects.Heir With {.ContentId = heir, .InheritedContentId = html})
            Management.Windows.Create(New ValueObjects.Window With {.ContentId = window, .Url = "http://example.test/map", .Description = "Map", .Width = "400", .Height = "300", .UserName = "", .UserLogin = "", .UserEmail = ""})
            Management.Popup.Create(New ValueObjects.Popup With {.ContentId = popup, .Url = "http://example.test/notice", .Width = "320", .Height = "200"})
            ' the divider's column is a zone of the editor that takes a module of its own
            Management.Divider.Create(New ValueObjects.Divider With {.ContentId = divider, .Name = "column", .Width = "50%", .Order = 1, .HasContent = True})
            ' The cache is synced and the editor reopened so that the divider's new zone exists
            ' when the next module is inserted into it.
            AdminScreensTests.SyncCache()
            page.OpenEditor()
            ' The zone name is "DZ", then the divider's Name, then "_" and its content id; a
            ' divider with id 57 gives "DZcolumn_57".
            Dim inColumn As Integer = page.Insert("htmlview", zone:="DZcolumn_" & divider)
            Management.HTMLView.Create(New ValueObjects.HtmlView With {.ContentId = inColumn, .Content = "<p class=""column"">In the column</p>"})
            ' the menu module shows the menu its settings name
            Dim menuAlias As String = NewLogin("mnu")
            Dim links As New DrataVia.Objects.Menu With {.MenuAlias = menuAlias, .Readers = "", .Editors = "", .Languages = ""}
            ' Add returns the new menu's id, which is assigned back so the item below can name its
            ' parent menu.
            links.Id = DrataVia.Menu.Management.MenuConfig.Add(links)
            DrataVia.Menu.Management.MenuItem.Add(New DrataVia.Objects.MenuItem With {.ParentMenu = links, .Hierarchy = "001", .Name = "Timetable", .Url = "/site/Home/timetable.ashx", .Readers = ""})
            ' The menu is created straight in the database, so the cache is synced before the
            ' settings screen, which names the menu by alias, is opened.
            AdminScreensTests.SyncCache()
            page.OpenSettings(menu).Set("META_menualias", menuAlias).Click("btnok")
            EditedPage.WithPageExport(page.Editor,
                Sub()
                    page.Publish()
                    Dim b As Browser = page.Visit()
                    ' the HTML, and again where a heir inherits it; the window's frame, the popup's script, the divider's column
                    Assert.Equal(2, Regex.Matches(b.Html, "<p class=""hours"">Open 9 to 5</p>").Count)
                    ' The window renders as an iframe whose id and name carry the window's content
                    ' id after the Fjan_ and Djan_ prefixes.
                    Assert.Contains("<iframe id=""Fjan_" & window & """ name=""Djan_" & window & """ src=""http://example.test/map"" width=""400"" height=""300""", b.Html)
                    Assert.Contains("window.open(""http://example.test/notice"",""POPUP" & popup & """,""scrollbars=NO,width=320,height=200"");", b.Html)
                    Assert.Matches("(?s)class=""divider-table"".*<p class=""column"">In the column</p>.*</table>", b.Html)
                    ' the context's values, the menu's items, the pages last published (this one)
                    Assert.Contains("Page.CurrentPageId [&percnt;&percnt;Page.CurrentPageId&percnt;&percnt;]: " & page.Info.Id & "<br />", b.Html)
                    Assert.Matches("<ul id=""" & menuAlias & "_Menu"" class=.wfmenu.>\s*<li[^>]*><a href=""/site/Home/timetable.ashx""[^>]*><span class=.title.>Timetable</span>", b.Html)
                    ' The newest published entry links to the page's area by name, which makes
                    ' this page the one just published.
                    Assert.Matches("lblquando_0"">[^<]*</span></td><td><a [^>]*>" & page.Info.Area.Name & "</a>", b.Html)
                    ' a visitor signs in through the login module
                    Dim visitor As String = NewVisitor("sign", "Signing")
                    ' After signing in, the response redirects, and the Location header must end
                    ' in default.ashx.
                    b.Set("txtlogin", visitor).Set("txtpwd", "Secret#123").Click("btnok")
                    Assert.EndsWith("/default.ashx", b.Answer.Location)
                End Sub)
        End Sub

        <Fact>
        Public Sub LoginModuleChangesTheSignedInVisitorsPasswordWithoutAskingTheOldOne()
            Licensed(Features.Administration, LoginModule)
            Dim page As New EditedPage("password")
            Dim login As Integer = page.Insert("Login")
            ' Password change is turned on and the old-password question off through the module's
            ' settings before the page is published.
            page.OpenSettings(login).Set("META_pwdchange", "True").Set("META_reqoldpwd", "False").Click("btnok")
            EditedPage.WithPageExport(page.Editor,
                Sub()
                    page.Publish()
                    ' a signed-in visitor sees no login box, only the new password and its confirmation
                    Dim visitor As String = NewVisitor("chg", "Changing")
                    ' This visit is signed in as the visitor, so the module shows only the new
                    ' password and its confirmation.
                    page.Visit(visitor).Set("txtpwdchg", "Changed#456").Set("txtpwdconf", "Changed#456").Click("btnok")
                    ' the new password signs the visitor in
                    Dim b As Browser = page.Visit().Set("txtlogin", visitor).Set("txtpwd", "Changed#456").Click("btnok")
                    Assert.EndsWith("/default.ashx", b.Answer.Location)
                End Sub)
        End Sub

        <Fact>
        Public Sub GalleryEditAddsAnImageThatTheSlideShowShowsToAVisitor()
            Licensed(Features.Administration, Features.Gallery, SlideShowModule)
            Dim page As New EditedPage("gallery")
            Dim slides As Integer = page.Insert("slideshow")
            ' the gallery's editor (behind its own licence check) makes a gallery of the page's area and adds an image
            Dim picture As New IO.MemoryStream()
            Using image As New Drawing.Bitmap(4, 4)
                image.Save(picture, Drawing.Imaging.ImageFormat.Png)
            End Using
            Dim name As String = NewLogin("Party")
            ' GalleryEdit takes the area id encrypted with EncNumber, and it is URL-encoded
            ' because the encrypted text goes into a query string.
            Dim b As Browser = page.Editor.Open("WFAdmin/Modules/Gallery/GalleryEdit.aspx", "AreaId=" & HttpUtility.UrlEncode(DrataVia.Library.Encryption.EncNumber(page.Info.Area.Id)))
            ' The gallery's folder is the lower-cased name, which is why the paths below are
            ' matched in lower case.
            b.Set("txtGaleria", name).Set("txtGalleryPath", name.ToLower()).Click("btnNextStepImagem").Click("btnNewItem")
            b.Set("txtOrdem", "1").Set("txtTitulo", "Cake").Upload("uplGalleryItem", "cake.png", picture.ToArray()).Click("btnAdicionarItem")
            Dim added As Match = Regex.Match(b.Html, "href=""(/[^""]*/" & name.ToLower() & "/cake.png)""[^>]*>Cake</a>")
            Assert.True(added.Success, "the gallery lists no image Cake")
            ' The leading slash is trimmed because Path.Combine returns a rooted second path on
            ' its own and would drop the web folder.
            Assert.True(IO.File.Exists(IO.Path.Combine(SiteHost.WebFolder, added.Groups(1).Value.TrimStart("/"c))))
            ' Finishing the editor returns the script that closes the dialog and rebinds its
            ' caller.
            Assert.Contains("CloseAndRebind();", b.Click("btnConcluir").Html)
            ' the slide show's settings choose it
            b = page.OpenSettings(slides)
            ' The gallery's id is read from the option that carries its name in the slide show's
            ' settings list.
            Dim gallery As String = Regex.Match(b.Html, "<option value=""(\d+)"">" & name & "</option>").Groups(1).Value
            b.Set("META_gallery", gallery).Click("btnok")
            EditedPage.WithPageExport(page.Editor,
                Sub()
                    page.Publish()
                    Assert.Contains("<img src=""" & added.Groups(1).Value & """ alt=""Cake""", page.Visit().Html)
                End Sub)
        End Sub

        <Fact>
        Public Sub GalleryEditKeepsItsGalleryWhenTheEditorGoesBackAStep()
            Licensed(Features.Administration, Features.Gallery)
            Dim page As New EditedPage("album")
            Dim picture As New IO.MemoryStream()
            Using image As New Drawing.Bitmap(4, 4)
                image.Save(picture, Drawing.Imaging.ImageFormat.Png)
            End Using
            Dim name As String = NewLogin("Album")
            Dim b As Browser = page.Editor.Open("WFAdmin/Modules/Gallery/GalleryEdit.aspx", "AreaId=" & HttpUtility.UrlEncode(DrataVia.Library.Encryption.EncNumber(page.Info.Area.Id)))
            ' the first step makes the gallery; the editor goes back to it, retitles it and goes on again
            b.Set("txtGaleria", name).Set("txtGalleryPath", name.ToLower()).Click("btnNextStepImagem").Click("btnBackStepGaleria")
            ' The second pass renames the gallery without setting a path, and the image link must
            ' still use the folder made at the first step.
            b.Set("txtGaleria", name & " 2").Click("btnNextStepImagem").Click("btnNewItem")
            b.Set("txtOrdem", "1").Set("txtTitulo", "Cake").Upload("uplGalleryItem", "cake.png", picture.ToArray()).Click("btnAdicionarItem")
            ' the image goes into the gallery made at the first step
            Assert.Matches("href=""/[^""]*/" & name.ToLower() & "/cake.png""[^>]*>Cake</a>", b.Html)
        End Sub

        <Fact>
        Public Sub FilesShowTheFilesItsConfigurationAdds()
            Licensed(Features.Administration, FilesModule)
            Dim page As New EditedPage("files")
            Dim files As Integer = page.Insert("files")
            ' the module's configuration (its Configuration button in the editor): its files tab adds an uploaded file
            Dim b As Browser = page.OpenConfiguration(files, "Files/Files.aspx")
            ' The tab strip posts back with argument "1" to switch to the files tab. The control
            ' name is taken from the page, whose script encodes quotes as &#39;.
            b.PostBack(Regex.Match(b.Html, "__doPostBack\(&#39;([^&]*configTabs)&#39;,&#39;1&#39;\)").Groups(1).Value, "1").Click("btAdd")
            ' The bytes only need to begin like a PDF; the name prices.pdf is what the visitor's
            ' link must download.
            b.Set("txttitle", "Price list").Upload("loadFile", "prices.pdf", Text.Encoding.ASCII.GetBytes("%PDF-1.4 prices")).Click("btSave")
            ' The grid lists the new file by its title in its first row (ctl02).
            Assert.Contains("lnkEditFile_0"" href=""javascript:__doPostBack(&#39;ctl00$MainContent$grdFiles$ctl02$lnkEditFile&#39;,&#39;&#39;)"">Price list</a>", b.Html)
            EditedPage.WithPageExport(page.Editor,
                Sub()
                    page.Publish()
                    Assert.Matches("class=""file pdf""[^>]*download=""prices.pdf"" href=""[^""]+""><span class=""title"">Price list</span></a>", page.Visit().Html)
                End Sub)
        End Sub

        <Fact>
        Public Sub GalleryEditSavesAPictureNamedInCapitalsInTheFormatItsNameGives()
            Licensed(Features.Administration, Features.Gallery)
            Dim page As New EditedPage("photos")
            Dim picture As New IO.MemoryStream()
            Using image As New Drawing.Bitmap(4, 4)
                image.Save(picture, Drawing.Imaging.ImageFormat.Png)
            End Using
            Dim name As String = NewLogin("Trip")
            Dim b As Browser = page.Editor.Open("WFAdmin/Modules/Gallery/GalleryEdit.aspx", "AreaId=" & HttpUtility.UrlEncode(DrataVia.Library.Encryption.EncNumber(page.Info.Area.Id)))
            b.Set("txtGaleria", name).Set("txtGalleryPath", name.ToLower()).Click("btnNextStepImagem").Click("btnNewItem")
            ' a camera names its pictures in capitals
            b.Set("txtOrdem", "1").Set("txtTitulo", "Beach").Upload("uplGalleryItem", "IMG_0001.JPG", picture.ToArray()).Click("btnAdicionarItem")
            ' The dot is escaped so that the pattern matches the literal file name only.
            Dim added As Match = Regex.Match(b.Html, "href=""(/[^""]*/" & name.ToLower() & "/IMG_0001\.JPG)""[^>]*>Beach</a>")
            Assert.True(added.Success, "the gallery lists no image Beach")
            ' JPEG data begins with FF D8, PNG data with 89 50
            Dim saved As Byte() = IO.File.ReadAllBytes(IO.Path.Combine(SiteHost.WebFolder, added.Groups(1).Value.TrimStart("/"c)))
            Assert.Equal(New Byte() {&HFF, &HD8}, saved.Take(2).ToArray())
        End Sub

        <Fact>
        Public Sub RedirectSendsTheVisitorToItsAddress()
            Licensed(Features.Administration, RedirectModule)
            Dim page As New EditedPage("moved")
            Dim redirect As Integer = page.Insert("redirect")
            ' The address is entered into the text box nested inside the urlto setting, and it is
            ' stored when the settings are confirmed.
            page.OpenSettings(redirect).Set("META_urlto$txturl", "http://example.test/moved").Click("btnok")
            EditedPage.WithPageExport(page.Editor,
                Sub()
                    page.Publish()
                    ' The visit receives a redirect whose Location is the configured address
                    ' itself.
                    Assert.Equal("http://example.test/moved", page.Visit().Answer.Location)
                End Sub)
        End Sub

    End Class

End Namespace
