' Runs the portal core inside the test process by building a fake HttpContext for each simulated
' request instead of going through a web server. Each test calls NewRequest to set
' HttpContext.Current before calling portal code, and Dispose clears it after each test. NewUser
' creates its membership account under a request of its own, so a test that needs a user calls
' NewRequest again afterwards for the request it means to check. Private PageRequest steps are
' reached by reflection to exercise what runs after the licence check. Publish and approval tests
' create their own rows and remove them in Finally blocks, because later tests read the same area
' 1 and page 1.
Imports System.IO
Imports System.Reflection
Imports System.Web
Imports System.Web.Security
Imports DrataVia.ValdaRex.PortalCore
Imports DrataVia.ValdaRex.PortalCore.Configuration
Imports Xunit
Imports Management = DrataVia.ValdaRex.Management
Imports ValueObjects = DrataVia.ValdaRex.ValueObjects

Namespace Portal

    ''' <summary>
    ''' The portal core (DrataVia.ValdaRex.PortalCore) the way the site runs it: one request at a time, against the WFFramework
    ''' database (db/40_portal.sql: portal "site", area "Home", page 1 "home"). Without a licence file
    ''' the site stops every page request at PageRequest.BeginRequest; the other tests call the code
    ''' that runs after that check.
    ''' </summary>
    Public Class PortalTests
        Implements IDisposable

        ''' <summary>
        ''' Gives the test AppDomain an application virtual path "/" and physical path, which
        ''' ASP.NET's runtime reads from these AppDomain keys. It only sets them when they are
        ''' absent, so a host that already set them keeps its values.
        ''' </summary>
        Shared Sub New()
            If AppDomain.CurrentDomain.GetData(".appVPath") Is Nothing Then
                AppDomain.CurrentDomain.SetData(".appVPath", "/")
                AppDomain.CurrentDomain.SetData(".appPath", AppDomain.CurrentDomain.BaseDirectory)
            End If
        End Sub

        ''' <summary>
        ''' xUnit creates a new instance per test and disposes it afterwards, so clearing the
        ''' context here keeps one test's fake request and user from reaching the next test on the
        ''' same thread.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            HttpContext.Current = Nothing
        End Sub

        Private Shared Sub NewRequest(url As String, Optional userName As String = Nothing)
            Dim uri As New Uri(url)
            HttpContext.Current = New HttpContext(New HttpRequest("", uri.GetLeftPart(UriPartial.Path), uri.Query.TrimStart("?"c)), New HttpResponse(New StringWriter()))
            If userName IsNot Nothing Then
                ' Only when a user is named; the principal has no roles, so an IsInRole check on
                ' it is false.
                HttpContext.Current.User = New System.Security.Principal.GenericPrincipal(New System.Security.Principal.GenericIdentity(userName), New String() {})
            End If
        End Sub

        ''' <summary>A new user (password Secret#123); returns its login.</summary>
        Private Shared Function NewUser() As String
            ' "por" plus the first 10 hex digits of a new GUID gives a 13-character login that
            ' will not clash with users left by earlier runs.
            Dim login As String = "por" & Guid.NewGuid().ToString("N").Substring(0, 10)
            ' Membership needs a current request; this replaces any context the caller had set.
            NewRequest("http://localhost/")
            Dim status As MembershipCreateStatus
            Membership.CreateUser(login, "Secret#123", login & "@example.test", "NOQUESTIONSET", "answer1", True, Nothing, status)
            Assert.Equal(MembershipCreateStatus.Success, status)
            Return login
        End Function

        ''' <summary>Runs one of PageRequest's steps after the licence check.</summary>
        Private Shared Sub RunPageRequestStep(name As String)
            ' Invokes a private Shared method of PageRequest by name with no arguments. A misspelt
            ' name makes GetMethod return Nothing, so the test fails on Invoke.
            GetType(PageRequest).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Nothing)
        End Sub

        <Fact>
        Public Sub PageRequestWithoutLicenceGoesToMaintenance()
            NewRequest("http://localhost/site/Home/home.ashx")
            ' Clears the loaded licence state so BeginRequest checks again and finds no licence
            ' file.
            SELVILOR.License.Manager.ResetLicense()
            Try
                PageRequest.BeginRequest()
            Catch ex As Threading.ThreadAbortException
                ' A redirect that ends the response aborts the thread; ResetAbort cancels that, so
                ' the assertion below runs and RedirectLocation is still on the response.
                Threading.Thread.ResetAbort()
            End Try
            Assert.EndsWith("maintenance.htm?ERROR=LICENSENOTFOUND", HttpContext.Current.Response.RedirectLocation)
        End Sub

        <Fact>
        Public Sub FriendlyUrlResolvesToItsPage()
            NewRequest("http://localhost/site/Home/home.ashx")
            ' Resolves alias "home" in area "Home" to page 1 and records the requested URL as
            ' ReturnURL; RewriteURL below depends on that current page.
            RunPageRequestStep("SetCurrentPage")
            Assert.Equal(1, Management.Settings.Request.CurrentPage.Id)
            Assert.EndsWith("/site/Home/home.ashx", Management.Settings.Request.ReturnURL)

            RunPageRequestStep("RewriteURL")
            Dim rewritten As String = CStr(HttpContext.Current.Items("URLREWRITED"))
            Dim prefix As String = Management.Settings.AppSettings.Paths.Templates & "roottemplate.aspx?PAGEID="
            Assert.StartsWith(prefix, rewritten)
            ' PAGEID carries the encrypted page number, so DecNumber turns it back into 1 instead
            ' of comparing encrypted text.
            Assert.Equal(1, DrataVia.Library.Encryption.DecNumber(rewritten.Substring(prefix.Length)))
        End Sub

        <Fact>
        Public Sub UnknownPageFallsBackToHomePage()
            NewRequest("http://localhost/site/Home/nosuchpage.ashx")
            ' An unknown alias still leaves a current page, the home page, with Action set to
            ' PageNotFound.
            RunPageRequestStep("SetCurrentPage")
            Assert.Equal(ValueObjects.RequestSettings.RequestAction.PageNotFound, Management.Settings.Request.Action)
            Assert.Equal(Management.Settings.AppSettings.HomePageId, Management.Settings.Request.CurrentPage.Id)
        End Sub

        <Fact>
        Public Sub LogInWithGoodAndBadPassword()
            Dim login As String = NewUser()

            NewRequest("http://localhost/login.aspx")
            Assert.False(DrataVia.ValdaRex.PortalCore.Security.Authentication.AuthenticateUser(login, "wrong", "", False, False))
            Assert.DoesNotContain(FormsAuthentication.FormsCookieName, HttpContext.Current.Response.Cookies.AllKeys)

            ' A fresh request, so the cookies checked below come only from the successful sign-in.
            NewRequest("http://localhost/login.aspx")
            Try
                ' A successful sign-in sets the forms cookie and redirects, which may abort the
                ' thread. The cookie and redirect are checked after ResetAbort.
                Assert.True(DrataVia.ValdaRex.PortalCore.Security.Authentication.AuthenticateUser(login, "Secret#123", "", False, False))
            Catch ex As Threading.ThreadAbortException
                Threading.Thread.ResetAbort()
            End Try
            ' Decrypting the ticket shows the cookie was issued by FormsAuthentication for this
            ' login, not merely that a cookie exists.
            Dim ticket As FormsAuthenticationTicket = FormsAuthentication.Decrypt(HttpContext.Current.Response.Cookies(FormsAuthentication.FormsCookieName).Value)
            Assert.Equal(login, ticket.Name)
            Assert.EndsWith("/default.ashx", HttpContext.Current.Response.RedirectLocation)
        End Sub

        <Fact>
        Public Sub GetUserFunctionGivesTheUsersEmail()
            Dim login As String = NewUser()
            NewRequest("http://localhost/site/Home/home.ashx")
            Dim userId As Integer = CInt(Membership.GetUser(login).ProviderUserKey)
            ' The function call is passed as text. For example, "GETUSER(42)" yields the e-mail of
            ' the user whose provider key is 42.
            Assert.Equal(login & "@example.test", New DrataVia.ValdaRex.PortalCore.Provider().ExecuteFunction("GETUSER(" & userId & ")"))
        End Sub

        <Fact>
        Public Sub FullUrlOfferedByTheCatalogueGivesTheRequestsUrl()
            NewRequest("http://localhost/site/Home/home.ashx")
            Dim provider As New DrataVia.ValdaRex.PortalCore.Provider()
            ' Single fails the test if the catalogue lists the variable none or several times. The
            ' entry's Path is wrapped in % signs, which Trim strips before the lookup.
            Dim entry = provider.ListContextVariables().Single(Function(v) v.Name = "Page.CurrentFullURL")
            Assert.Equal("http://localhost/site/Home/home.ashx", provider.GetContextValue(entry.Path.Trim("%"c)))
        End Sub

        <Fact>
        Public Sub PublishPageWithoutApprovalGroup()
            ' Area 1 has no approval group, so the page is published at once (Manager.StartPublish).
            Dim publisher As String = NewUser()
            ' The publisher is named both in the PUBLISHLOGIN query value and as the request's
            ' principal; LastPublisher is expected to be that login.
            NewRequest("http://localhost/site/Home/home.ashx?PUBLISHLOGIN=" & publisher, publisher)
            ' With no approval group on the area, the mode is AuditAndPublish, so StartPublish
            ' followed by EndPublish completes the publication without any approval.
            Assert.Equal(Publish.PublishMode.AuditAndPublish, Publish.VerifyPublishMode(1))
            Publish.StartPublish(1)
            Publish.EndPublish(1)
            Dim page As ValueObjects.PortalPage = Management.PortalPage.GetInfo(1)
            Assert.True(page.Published)
            Assert.Equal(publisher, page.LastPublisher)
        End Sub

        <Fact>
        Public Sub PublishingInAnAreaWithAnApprovalGroupWaitsForTheGroupsRole()
            ' Area 1 needs one approval of role R, whose member is another user than the publisher.
            Dim publisher As String = NewUser()
            Dim approver As String = NewUser()
            ' AddRole returns the new role's id, which is stored back on the role because the user
            ' link and the approval group both need it.
            Dim role As DrataVia.Objects.Interfaces.IRole = DrataVia.AccessManagement.RoleManager.RoleManagement.GetObject()
            role.Name = "Approvers " & approver
            role.Enabled = True
            role.Id = DrataVia.AccessManagement.RoleManager.RoleManagement.AddRole(role)
            DrataVia.AccessManagement.RoleManager.RoleManagement.AppendRolestoUser(CInt(Membership.GetUser(approver).ProviderUserKey), New List(Of Integer) From {role.Id})
            ' GroupId is the role's id; Quantity 1 asks for one approval, and Order 1 makes this
            ' the first step.
            Dim group As New ValueObjects.ApprovalGroup With {.AreaId = 1, .GroupId = role.Id, .Quantity = 1, .Order = 1}
            Management.Approval.Group.Create(group)
            Try
                NewRequest("http://localhost/site/Home/home.ashx", publisher)
                ' Once the area has a group, the mode becomes Flow, and StartApproval leaves the
                ' page Pending with a flow waiting for that role.
                Assert.Equal(Publish.PublishMode.Flow, Publish.VerifyPublishMode(1))
                Assert.Equal(Publish.ApprovalStatus.Pending, Publish.StartApproval(1))
                Assert.Equal(role.Id, Management.Approval.Flow.GetInfo(1).RoleId)
            Finally
                Management.Approval.Group.Delete(group.Id)
                Management.Approval.Flow.Delete(1)
            End Try
        End Sub

        <Fact>
        Public Sub RollingBackASecondPublishRestoresTheContentItBackedUp()
            ' A rolled back publish leaves its backup behind; the next publish backs up anew.
            Dim pageId As Integer = 900000 + New Random().Next(99999)
            NewRequest("http://localhost/site/Home/home.ashx")
            Dim item As New ValueObjects.PublishedContent With {.ContentId = pageId, .PageId = pageId, .Content = "first", .ContentArea = "main"}
            Management.Content.Published.Create(item)
            Try
                Publish.StartPublish(pageId)
                Publish.RollbackPublish(pageId)
                ' Re-read from the store so that the update targets the row the first rollback
                ' left.
                item = Management.Content.Published.List(pageId, False)(0)
                item.Content = "second"
                Management.Content.Published.Update(item)
                ' The second cycle must restore "second" as the only row. A backup kept from the
                ' first cycle would bring back "first" or add a second row.
                Publish.StartPublish(pageId)
                Publish.RollbackPublish(pageId)
                Dim restored As List(Of ValueObjects.PublishedContent) = Management.Content.Published.List(pageId, False)
                Assert.Equal(1, restored.Count)
                Assert.Equal("second", restored(0).Content)
            Finally
                ' Deletion takes two steps: rows are first marked, then the marked rows are
                ' removed.
                Management.Content.Published.MarkDeleteAll(pageId)
                Management.Content.Published.DeleteAllMarked(pageId)
            End Try
        End Sub

        <Fact>
        Public Sub DeletedPageNoLongerResolvesFromItsAddress()
            NewRequest("http://localhost/site/Home/home.ashx")
            ' The random alias suffix keeps repeated runs from meeting a page left by an earlier
            ' run.
            Dim page As New ValueObjects.PortalPage With {.Alias = "gone" & Guid.NewGuid().ToString("N").Substring(0, 10), .Title = "gone", .Area = Management.Area.GetInfo(1), .Readers = "", .Editors = "", .Keywords = "", .MetaTags = "", .Published = True}
            Management.PortalPage.Create(page)
            NewRequest("http://localhost/site/Home/" & page.Alias & ".ashx")
            RunPageRequestStep("SetCurrentPage")
            Assert.Equal(page.Id, Management.Settings.Request.CurrentPage.Id)

            ' After the delete, the same address takes the PageNotFound path, as an unknown alias
            ' does.
            Assert.True(Management.PortalPage.Delete(page.Id))
            NewRequest("http://localhost/site/Home/" & page.Alias & ".ashx")
            RunPageRequestStep("SetCurrentPage")
            Assert.Equal(ValueObjects.RequestSettings.RequestAction.PageNotFound, Management.Settings.Request.Action)
        End Sub

        <Fact>
        Public Sub ApprovalByTheFirstGroupMovesTheFlowToTheSecondGroup()
            ' Area 1 needs one approval of role R1 (order 1), then one of role R2 (order 2).
            Dim publisher As String = NewUser()
            Dim approvers As New List(Of String) From {NewUser(), NewUser()}
            Dim roles As New List(Of Integer)
            Dim groups As New List(Of ValueObjects.ApprovalGroup)
            For i As Integer = 0 To 1
                Dim role As DrataVia.Objects.Interfaces.IRole = DrataVia.AccessManagement.RoleManager.RoleManagement.GetObject()
                role.Name = "Approvers " & approvers(i)
                role.Enabled = True
                role.Id = DrataVia.AccessManagement.RoleManager.RoleManagement.AddRole(role)
                DrataVia.AccessManagement.RoleManager.RoleManagement.AppendRolestoUser(CInt(Membership.GetUser(approvers(i)).ProviderUserKey), New List(Of Integer) From {role.Id})
                roles.Add(role.Id)
                ' Loop pass i = 0 gives approvers(0)'s role Order 1, and pass i = 1 gives
                ' approvers(1)'s role Order 2.
                groups.Add(New ValueObjects.ApprovalGroup With {.AreaId = 1, .GroupId = role.Id, .Quantity = 1, .Order = i + 1})
                Management.Approval.Group.Create(groups(i))
            Next
            Try
                NewRequest("http://localhost/site/Home/home.ashx", publisher)
                Assert.Equal(Publish.ApprovalStatus.Pending, Publish.StartApproval(1))
                ' The first group's approver acts in a request of their own.
                NewRequest("http://localhost/site/Home/home.ashx", approvers(0))
                Using Licence.GrantOn(New SiteHost() {})
                    ' Still Pending, because the Order 2 group has not yet approved.
                    Assert.Equal(Publish.ApprovalStatus.Pending, Publish.UpdateApproval(1))
                End Using
                ' The stored flow now waits for R2.
                Assert.Equal(roles(1), DrataVia.DataMapper.DBContext.GetItem(Of ValueObjects.ApprovalFlow)(1, Nothing, Nothing, DrataVia.Library.CacheManagement.CacheType.NoCache).RoleId)
            Finally
                For Each group As ValueObjects.ApprovalGroup In groups
                    Management.Approval.Group.Delete(group.Id)
                Next
                Management.Approval.Flow.Delete(1)
            End Try
        End Sub

        <Fact>
        Public Sub StartingAnApprovalKeepsThePublishFilesOfOtherPages()
            ' Page 1's approval clears page 1's publish files (PAG_1...), not those of page 12 (PAG_12...).
            NewRequest("http://localhost/site/Home/home.ashx", NewUser())
            ' The publish folder under the pages' physical path is created before the files are
            ' written.
            Dim folder As String = Management.Settings.AppSettings.Paths.PagesPhysical & "Publish\"
            DrataVia.Library.Folders.Create(folder, Nothing)
            ' "PAG_1" is a prefix of "PAG_12", so this pair shows whether clearing page 1's files
            ' also takes those of page 12, whose names merely begin the same way.
            Dim own As String = folder & "PAG_1REPtest.APP"
            Dim other As String = folder & "PAG_12REPtest.APP"
            DrataVia.Library.Files.AppendtoFile(own, "PAG_1OR_1CTT_1.APP" & vbNewLine, Nothing)
            DrataVia.Library.Files.AppendtoFile(other, "PAG_12OR_1CTT_1.APP" & vbNewLine, Nothing)
            Try
                ' The returned status is not checked; only the effect on the files is.
                Publish.StartApproval(1)
                Assert.False(DrataVia.Library.Files.FileExists(own))
                Assert.True(DrataVia.Library.Files.FileExists(other))
            Finally
                ' Both files are removed whether or not StartApproval cleared them.
                DrataVia.Library.Files.DeleteFile(own, Nothing)
                DrataVia.Library.Files.DeleteFile(other, Nothing)
            End Try
        End Sub

    End Class

End Namespace
