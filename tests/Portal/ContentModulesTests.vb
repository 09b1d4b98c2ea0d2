Imports System.IO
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

        <Fact>
        Public Sub HtmlViewShowsItsHtml()
            NewPageRequest()
            Dim content As Integer = NewContent()
            Management.HTMLView.Create(New ValueObjects.HtmlView With {.ContentId = content, .Content = "<p class=""x"">Opening hours</p>"})

            Dim view = Place(Of Modules.HTMLView)(content)
            PageDriver.Raise(view, "Page_Load")
            Assert.Contains("<p class=""x"">Opening hours</p>", Render(view))
        End Sub

        <Fact>
        Public Sub PollTakesAVoteAndShowsTheCount()
            NewPageRequest()
            Dim content As Integer = NewContent()
            Dim poll As New ValueObjects.Poll With {.AreaId = 1, .Question = "Coffee or tea?", .Published = True, .GraphType = 1, .Image = "", .Message = "", .Voted = ""}
            poll.Answers = New List(Of ValueObjects.PollAnswer) From {
                New ValueObjects.PollAnswer With {.Answer = "Coffee", .Poll = poll, .Image = "", .AltText = "", .Message = ""},
                New ValueObjects.PollAnswer With {.Answer = "Tea", .Poll = poll, .Image = "", .AltText = "", .Message = ""}}
            Management.Poll.Create(poll)
            Management.Poll.Reference.Create(New ValueObjects.PollContent With {.ContentId = content, .Poll = poll})

            Dim view = Place(Of Modules.Poll1)(content)
            PageDriver.Raise(view, "Page_Load")
            Dim html As String = Render(view)
            Assert.Contains("Coffee or tea?", html)
            Assert.Contains(">Tea<", html)

            Dim tea As ValueObjects.PollAnswer = poll.Answers.Single(Function(a) a.Answer = "Tea")
            CType(PageDriver.Ctl(Of PlaceHolder)(view, "phanswers").FindControl("SEL_" & tea.Id), RadioButton).Checked = True
            PageDriver.Raise(view, "btnVote_Click")
            Assert.Equal(1, Management.Poll.GetInfo(poll.Id).Answers.Single(Function(a) a.Id = tea.Id).Votes)
            Assert.Contains("1 [100%]", Render(view))
        End Sub

        <Fact>
        Public Sub EventsListTheirEvents()
            NewPageRequest()
            Dim content As Integer = NewContent()
            Management.Events.Create(New ValueObjects.Events With {.ContentId = content, .Title = "Summer fair", .Description = "Stalls and music", .Local = "Main square", .BeginDate = Now.AddDays(3), .EndDate = Now.AddDays(4), .Image = ""})

            Dim view = Place(Of Modules._Event)(content)
            Register("Events/List.ascx")
            PageDriver.Ctl(Of Repeater)(view, "repevent").ItemTemplate = Template(New Image With {.ID = "imgevent"}, New Label With {.ID = "lbltitle"}, New Label With {.ID = "lbltext"}, New Label With {.ID = "lbllocal"})
            PageDriver.Raise(view, "Page_Load")
            Dim html As String = Render(view)
            Assert.Contains("Summer fair", html)
            Assert.Contains("Main square", html)
        End Sub

        <Fact>
        Public Sub ClassifiedsListTheirAds()
            NewPageRequest()
            Dim content As Integer = NewContent()
            Management.Classifieds.Create(New ValueObjects.Classifieds With {.ContentId = content, .Title = "Bicycle", .Description = "Red, 21 gears", .UserName = "Ann", .UserEmail = "ann@example.test", .PublishDate = Now, .Price = 0, .Image = "", .Thumbnail = ""})

            Dim view = Place(Of Modules.Classifieds)(content)
            Register("Classifieds/Classifieds.ascx")
            PageDriver.Ctl(Of Repeater)(view, "repclassifieds").ItemTemplate = Template(New Image With {.ID = "imgthumbnail"}, New HyperLink With {.ID = "lnktitle"}, New HyperLink With {.ID = "lnkusername"})
            PageDriver.Raise(view, "Page_Load")
            Dim html As String = Render(view)
            Assert.Contains(">Bicycle<", html)
            Assert.Contains("mailto:ann@example.test", html)
        End Sub

        <Fact>
        Public Sub FeedbackOffersItsSubjects()
            NewPageRequest()
            Dim content As Integer = NewContent()
            Management.Feedback.Create(New ValueObjects.Feedback With {.ContentId = content, .Subject = "Opening hours", .Email = "desk@example.test"})

            Dim view = Place(Of Modules.Feedback)(content)
            Register("feedback/Feedback.ascx")
            PageDriver.Raise(view, "Page_Load")
            Assert.Contains(">Opening hours<", Render(PageDriver.Ctl(Of DropDownList)(view, "lstsubject")))
        End Sub

        <Fact>
        Public Sub BirthdaysShowWhoHasABirthdayToday()
            Dim login As String = NewLogin("bday")
            CreateUser(login, "Secret#123")
            NewPageRequest()
            Dim user = DrataVia.AccessManagement.UserManager.GetUser(login)
            user.FullName = "Birthday " & login
            user.BirthDate = Today.AddYears(-30)
            DrataVia.AccessManagement.UserManager.UpdateUser(user)

            Dim view = Place(Of Modules.Birthdates)(NewContent())
            view.MetaValues = New Hashtable From {{"showscroll", True}}
            PageDriver.Ctl(Of Telerik.Web.UI.RadRotator)(view, "MainRotator").ItemTemplate = Template(New PlaceHolder With {.ID = "phfoto"}, New PlaceHolder With {.ID = "phnome"}, New Label With {.ID = "lblaniversario"}, New Label With {.ID = "lbldiasemana"}, New Label With {.ID = "lblSetor"})
            PageDriver.Raise(view, "Page_Load")
            Assert.Contains("Birthday " & login, Render(view))
        End Sub

        <Fact>
        Public Sub PhoneBookFindsAMember()
            Dim login As String = NewLogin("book")
            CreateUser(login, "Secret#123")
            NewPageRequest()
            Dim user = DrataVia.AccessManagement.UserManager.GetUser(login)
            user.FullName = "Book " & login
            DrataVia.AccessManagement.UserManager.UpdateUser(user)

            Dim view = Place(Of Modules.UserBook1)(NewContent())
            Dim list = PageDriver.Ctl(Of Modules.UserList)(view, "usersList")
            PageDriver.Ctl(Of Repeater)(list, "rptUsers").ItemTemplate = New CompiledTemplateBuilder(Sub(item) item.Controls.Add(PageDriver.Build(Of Modules.UserListItem)().WithId("userItem")))
            PageDriver.Raise(view, "Page_Load")
            ' a book of the members lists them when the visitor searches
            PageDriver.Ctl(Of TextBox)(view, "txtSearch").Text = login
            PageDriver.Raise(view, "btSearch_Click")
            Assert.Contains("Book " & login, Render(view))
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
