Imports System.Text.RegularExpressions
Imports Xunit
Imports Enc = DrataVia.Library.Encryption
Imports Management = DrataVia.ValdaRex.Management

Namespace Portal

    ''' <summary>
    ''' The portal's own pages at the site's root (login.aspx, logoff.aspx, default.aspx) and a portal page's header,
    ''' opened and posted back through their markup as the site compiles it (tests/Site.vb).
    ''' </summary>
    Public Class PortalScreensTests
        Inherits UsersTest

        <Fact>
        Public Sub LoginSignsAMemberInAndLogoffSignsOut()
            Dim login As String = NewLogin("sign")
            CreateUser(login, "Secret#123")
            Dim visitor As New Browser()
            ' an anonymous visitor of the site's root is sent to the sign-in page
            Assert.Equal("/login.aspx", visitor.Open("default.aspx").Answer.Location)

            visitor.Open("login.aspx").Set("signonlogin", login).Set("signonsenha", "Wrong#123").Click("btlogin")
            Dim refused As String = "alert('" & DrataVia.ValdaRex.Management.MngGlossary.LoginFailedMsg() & "');"
            Assert.Contains(refused, visitor.Html)
            Assert.Null(visitor.Answer.Location)
            visitor.Open("login.aspx").Set("signonlogin", login).Set("signonsenha", "Secret#123").Click("btlogin")
            ' signed in on the bare sign-in page, the member goes to the site's default page,
            Assert.EndsWith("/default.ashx", visitor.Answer.Location)
            Assert.DoesNotContain(refused, visitor.Html)
            ' which greets the member (the portal's pages run behind the licence check: the test's own call)
            Licensed()
            Assert.Contains("id=""WFPageBanner_CTWFPageBanner_btlogoff""", New Browser(login).Open("default.ashx").Html)

            Dim member As New Browser(login)
            member.Open("logoff.aspx").Click("btlogoff")
            Assert.Equal("/login.aspx", member.Answer.Location)
        End Sub

        <Fact>
        Public Sub ThePageHeaderGivesAVisitorItsLoginAndAnAdministratorSignOutEditAndAdmin()
            Licensed(Features.Administration)
            ' the template the setup makes the site's default: the page banner's controls, which the Manager configures,
            ' and the signed-in user's block
            Dim template As String = "WFContent/Templates/ztemplate2022.aspx"
            Dim page As String = "PAGEID=" & Enc.EncNumber(Management.Settings.AppSettings.HomePageId)
            Dim visitor As Browser = New Browser().Open(template, page)
            ' a visitor: one Login, to the sign-in page with the page to return to; no user's block
            Assert.Equal({"btnlogin"}, HeaderControls(visitor))
            Assert.Matches("value=""Login"" onClick=""javascript:window.location='/login.aspx\?ReturnUrl=http://[^/']+/site/Home/home\.ashx';""", Net.WebUtility.HtmlDecode(visitor.Html))
            Assert.DoesNotContain("id=""logoffbutton""", visitor.Html)
            ' its Login leads to the sign-in page, and the sign-in back to the page
            Dim returnUrl As String = Regex.Match(Net.WebUtility.HtmlDecode(visitor.Html), "login\.aspx\?ReturnUrl=([^']+)'").Groups(1).Value
            Dim login As String = NewLogin("back")
            CreateUser(login, "Secret#123")
            visitor.Open("login.aspx", "ReturnUrl=" & returnUrl).Set("signonlogin", login).Set("signonsenha", "Secret#123").Click("btlogin")
            Assert.Equal(returnUrl, visitor.Answer.Location)

            Dim admin As Browser = AdminScreensTests.NewAdmin().Open(template, page)
            Assert.Equal({"btlogoff", "btnedit", "btnadmin"}, HeaderControls(admin))
            ' the user's Sign out and Edit portal are the captions of the banner's Sign out and Edit
            Assert.Matches("<label for=""WFPageBanner_CTWFPageBanner_btlogoff""><span id=""logoffbutton"">", admin.Html)
            Assert.Matches("<label for=""WFPageBanner_CTWFPageBanner_btnedit""><span id=""editarportallabel"">", admin.Html)
            ' Edit opens the page editor (its tool bar), Admin the administration's start page
            Assert.Matches("id=""WFPageBanner_CTWFPageBanner_btnadmin""[^>]* value=""Admin"" onClick=""javascript:window.location='/WFAdmin/adminpage\.aspx';""", Net.WebUtility.HtmlDecode(admin.Html))
            Dim edit As Match = Regex.Match(Net.WebUtility.HtmlDecode(admin.Html), "id=""WFPageBanner_CTWFPageBanner_btnedit""[^>]*window.location='http://[^/]+/([^?]+)\?([^']+)'")
            Assert.Contains("$lstmodules""", admin.Open(edit.Groups(1).Value, edit.Groups(2).Value).Html)
            admin.Open("WFAdmin/adminpage.aspx")
            Assert.Null(admin.Answer.Location)
            Assert.Contains("_MainContent_lbluser""", admin.Html)
            ' Sign out ends the session
            Assert.Equal("/login.aspx", admin.Open(template, page).Click("btlogoff").Answer.Location)
        End Sub

        <Fact>
        Public Sub AMemberInNoGroupIsNoEditorOfTheNewInstallsHomePage()
            Licensed(Features.Administration)
            Dim page As String = "PAGEID=" & Enc.EncNumber(Management.Settings.AppSettings.HomePageId)
            Dim login As String = NewLogin("member")
            CreateUser(login, "Secret#123")
            ' the setup's home page names its editors, the administrators: a member's header has Sign out only
            Assert.Equal({"btlogoff"}, HeaderControls(New Browser(login).Open("WFContent/Templates/ztemplate2022.aspx", page)))
        End Sub

        ''' <summary>The page banner's controls the page shows (ids, in their order); the template has no others.</summary>
        Private Shared Function HeaderControls(b As Browser) As String()
            Assert.DoesNotMatch("id=""(btnlogin|btlogoff|btnedit|lnkapprove|btnadmin)""", b.Html)
            Return Regex.Matches(b.Html, "id=""WFPageBanner_CTWFPageBanner_(\w+)""").Cast(Of Match)().Select(Function(m) m.Groups(1).Value).ToArray()
        End Function

        <Fact>
        Public Sub RegistrationKeepsTheMembersOwnData()
            ' the member's location is one of the site's: a new install has one
            Dim login As String = NewLogin("mine")
            CreateUser(login, "Secret#123")
            Dim member As New Browser(login)
            member.Open("Registration.aspx").Set("txtname", "Own " & login).Click("btnok")
            Assert.Equal("Own " & login, member.Open("Registration.aspx").Field("txtname"))
            NewRequest()
            Assert.Equal("Own " & login, DrataVia.AccessManagement.UserManager.GetUser(login).FullName)
        End Sub

    End Class

End Namespace
