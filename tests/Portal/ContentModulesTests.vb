Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Web.Security
Imports DrataVia.AccessManagement.RoleManager
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Xunit
Imports Modules = DrataVia.ValdaRex.BaseModules.UI
Imports Management = DrataVia.ValdaRex.BaseModules.Management
Imports ValueObjects = DrataVia.ValdaRex.BaseModules.ValueObjects
Imports PortalMng = DrataVia.ValdaRex.Management

Namespace Portal

    ''' <summary>
    ''' The content modules of 062 on a portal page: each shows what was saved for its content (the module's
    ''' control ID), rendered as the page renders it. Their tables are in db/45_basemodules.sql and
    ''' db/46_basemodules_more.sql.
    ''' </summary>
    Public Class ContentModulesTests
        Inherits UsersTest

        Private Const BirthdaysModule As String = "94D89985-C340-4820-B2DF-3DC8DDABF826"
        Private Const PhoneBookModule As String = "7C44DDE3-8893-436f-BBBF-1F88307174CD"
        Private Const DynamicRolesModule As String = "47689448-FCF2-46D9-91EC-26BD6F9D29DA"
        Private Const UserAvatarModule As String = "5B5E4308-19B6-4485-8AA8-625FCA0309C6"
        Private Const EventsModule As String = "22298063-DDCC-42C1-95B3-953B92B85B48"
        Private Const ClassifiedsModule As String = "5C2DDA58-148B-45D8-90CD-1F75015CC2D8"
        Private Const FeedbackModule As String = "56C0EF18-CE76-4a8d-A17D-88D88C85F7EB"
        Private Const PollModule As String = "CC7ED58F-8D8F-46e4-8525-07A395DD9057"

        ''' <summary>A visit of the home page (page 1 of db/40_portal.sql).</summary>
        Private Shared Sub NewPageRequest()
            HttpContext.Current = New HttpContext(New SiteWorkerRequest("site/Home/home.ashx", ""))
            PortalMng.Settings.Request.CurrentPage = PortalMng.PortalPage.GetInfo(1)
        End Sub

        ''' <summary>A new content (module instance) on page 1; its id is the module control's ID.</summary>
        Private Shared Function NewContent() As Integer
            Dim info As New DrataVia.ValdaRex.ValueObjects.Content With {.PageId = 1, .Published = True}
            PortalMng.Content.Create(info)
            Return info.Id
        End Function

        ''' <summary>The module as the portal registers it: its import (in the site, which loads the module's control).</summary>
        Private Shared Sub Register(component As String)
            Dim result = SiteHost.Current.Call("DrataVia.ValdaRex.Management.Modules, DrataVia.ValdaRex.Management", "ImportModule", component, Nothing)(1)
            Assert.Contains(result.ToString(), {"Imported", "Updated"})
        End Sub

        ''' <summary>The module's control on a page, with the content's id as its ID.</summary>
        Private Shared Function Place(Of T As {Control, New})(contentId As Integer) As T
            Dim ctl = PageDriver.Build(Of T)()
            ctl.ID = contentId.ToString()
            Call New ModulePage().Controls.Add(ctl)
            Return ctl
        End Function

        Private Shared Function Render(ctl As Control) As String
            Dim html As New StringWriter()
            ctl.RenderControl(New HtmlTextWriter(html))
            Return html.ToString()
        End Function

        ''' <summary>A repeater's item template as the markup gives it: controls of these types and IDs.</summary>
        Private Shared Function Template(ParamArray controls As Control()) As ITemplate
            Return New CompiledTemplateBuilder(
                Sub(item)
                    For Each c In controls
                        Dim copy = CType(Activator.CreateInstance(c.GetType()), Control)
                        copy.ID = c.ID
                        item.Controls.Add(copy)
                    Next
                End Sub)
        End Function

        ''' <summary>A visitor of the site: a new user with the full name given (and a birthday today).</summary>
        Private Shared Function NewVisitor(prefix As String, fullName As String, Optional birthday As Boolean = False) As String
            Dim login As String = NewLogin(prefix)
            CreateUser(login, "Secret#123")
            Dim user = DrataVia.AccessManagement.UserManager.GetUser(login)
            user.FullName = fullName & " " & login
            If birthday Then user.BirthDate = Today.AddYears(-30)
            DrataVia.AccessManagement.UserManager.UpdateUser(user)
            Return login
        End Function

        <Fact>
        Public Sub PeopleModulesShowTheSitesMembersToAVisitor()
            Licensed(Features.Administration, BirthdaysModule, PhoneBookModule, DynamicRolesModule, UserAvatarModule)
            Dim visitor As String = NewVisitor("bday", "Birthday", birthday:=True)
            Dim roles = {NewRole(NewLogin("Choir")), NewRole(NewLogin("Band"))}
            RoleManagement.AppendRolestoUser(CInt(Membership.GetUser(visitor).ProviderUserKey), roles.Select(Function(r) r.Id).ToList())

            Dim page As New EditedPage("people")
            page.Insert("birthdates")
            page.Insert("phonebook")
            page.Insert("dynamicroles")
            page.Insert("useravatar")
            EditedPage.WithPageExport(page.Editor,
                Sub()
                    page.Publish()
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
            Dim events As Integer = page.Insert("event")
            Dim classifieds As Integer = page.Insert("classifieds")
            Dim feedback As Integer = page.Insert("feedback")
            Dim poll As Integer = page.Insert("poll")
            Management.Events.Create(New ValueObjects.Events With {.ContentId = events, .Title = "Summer fair", .Description = "Stalls and music", .Local = "Main square", .BeginDate = Now.AddDays(3), .EndDate = Now.AddDays(4), .Image = ""})
            Management.Classifieds.Create(New ValueObjects.Classifieds With {.ContentId = classifieds, .Title = "Bicycle", .Description = "Red, 21 gears", .UserName = "Ann", .UserEmail = "ann@example.test", .PublishDate = Now, .Price = 0, .Image = "", .Thumbnail = ""})
            Management.Feedback.Create(New ValueObjects.Feedback With {.ContentId = feedback, .Subject = "Opening hours", .Email = "desk@example.test"})
            Management.Feedback.Create(New ValueObjects.Feedback With {.ContentId = feedback, .Subject = "Lost and found", .Email = "desk@example.test"})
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
                    Dim subjects As String = Regex.Match(b.Html, "(?s)<select name=""[^""]*lstsubject"".*?</select>").Value
                    Assert.Contains(">Opening hours</option>", subjects)
                    Assert.Contains(">Lost and found</option>", subjects)
                    Assert.Matches("(?s)>Coffee or tea\?</span>.*>Coffee</label>.*>Tea</label>", b.Html)
                    ' a visitor votes and sees the count
                    Dim tea As ValueObjects.PollAnswer = question.Answers.Single(Function(a) a.Answer = "Tea")
                    b.Set("PollItem", "SEL_" & tea.Id).Click("btnVote")
                    Assert.Contains("1 [100%]", b.Html)
                    Assert.Equal(1, Management.Poll.GetInfo(question.Id).Answers.Single(Function(a) a.Id = tea.Id).Votes)
                End Sub)
        End Sub

        <Fact>
        Public Sub FilesListTheirFiles()
            NewPageRequest()
            Dim content As Integer = NewContent()
            DrataVia.DataMapper.DBContext.AddItem(New ValueObjects.WFFile With {.ContentId = content, .Title = "Price list", .Filename = "prices.pdf", .Description = "", .Category = "", .Creator = "tester", .CreationDate = Now})

            Dim view = Place(Of Modules.FilesTiles)(content)
            PageDriver.Ctl(Of Repeater)(view, "repFiles").ItemTemplate = New CompiledTemplateBuilder(Sub(item) item.Controls.Add(PageDriver.Build(Of Modules.FileItem)().WithId("fiFile")))
            PageDriver.Raise(view, "Page_Load")
            Dim html As String = Render(view)
            Assert.Contains("Price list", html)
            Assert.Contains("file pdf", html)
        End Sub

        <Fact>
        Public Sub GallerySlideShowShowsItsImages()
            NewPageRequest()
            Dim gallery As New ValueObjects.Gallery With {.AreaId = 1, .Description = "Party", .Path = "party"}
            Management.Gallery.Create(gallery)
            Management.GalleryItem.Create(New ValueObjects.GalleryItem With {.Gallery = gallery, .Title = "Cake", .FileName = "cake.jpg", .Description = "", .Order = 1})

            Dim view = Place(Of Modules.SlideShow)(NewContent())
            view.MetaValues = New Hashtable From {{"gallery", gallery.Id.ToString()}}
            PageDriver.Raise(view, "Page_Init")
            Assert.Contains("cake.jpg", Render(view))
        End Sub

    End Class

    ''' <summary>The portal page that holds a module: the test renders the module alone, outside the form the page renders it in.</summary>
    Friend Class ModulePage
        Inherits Page

        Public Sub New()
            EnableEventValidation = False
        End Sub

        Public Overrides Sub VerifyRenderingInServerForm(control As Control)
        End Sub
    End Class

    Friend Module ControlIds
        <Runtime.CompilerServices.Extension>
        Friend Function WithId(Of T As Control)(ctl As T, id As String) As T
            ctl.ID = id
            Return ctl
        End Function
    End Module

End Namespace
