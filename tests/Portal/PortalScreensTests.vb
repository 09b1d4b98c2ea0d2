Imports Xunit

Namespace Portal

    ''' <summary>
    ''' The portal's own pages at the site's root (login.aspx, logoff.aspx, default.aspx), opened and posted back
    ''' through their markup as the site compiles it (tests/Site.vb).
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
            ' signed in, the member stays on the page the sign-in was made on
            Assert.EndsWith("/login.aspx", visitor.Answer.Location)
            Assert.DoesNotContain(refused, visitor.Html)

            Dim member As New Browser(login)
            member.Open("logoff.aspx").Click("btlogoff")
            Assert.Equal("/login.aspx", member.Answer.Location)
        End Sub

        <Fact>
        Public Sub RegistrationKeepsTheMembersOwnData()
            ' the member's location is one of the site's, which its administrator adds
            Using Licence.Grant(Features.Administration)
                AdminScreensTests.NewLocation(AdminScreensTests.NewAdmin())
            End Using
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
