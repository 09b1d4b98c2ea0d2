' Creates users through Membership and checks sign-in, password change, lockout and unlock,
' refusals at creation, paged search and unapproved accounts. Every user comes from the base
' class's CreateUser, which asserts Success. Each Membership call gets its own NewRequest, so no
' call reuses an answer given earlier in the same request.
Imports System.Web
Imports System.Web.Security
Imports Xunit

''' <summary>
''' Users through the membership provider (WFMembershipProvider) the way the site joins it:
''' System.Web.Security.Membership configured in app.config, against the WFFramework database.
''' </summary>
Public Class UserTests
    Inherits UsersTest

    <Fact>
    Public Sub CreateValidateLockAndChangePassword()
        Dim login As String = NewLogin("usr")
        CreateUser(login, "Secret#123")

        NewRequest()
        Assert.True(Membership.ValidateUser(login, "Secret#123"))
        NewRequest()
        Assert.False(Membership.ValidateUser(login, "wrong"))

        NewRequest()
        ' ChangePassword needs the current password; from here on only the new one validates.
        Assert.True(Membership.Provider.ChangePassword(login, "Secret#123", "Changed#456"))
        NewRequest()
        Assert.False(Membership.ValidateUser(login, "Secret#123"))
        NewRequest()
        Assert.True(Membership.ValidateUser(login, "Changed#456"))

        ' five failed attempts inside the attempt window lock the account
        For i As Integer = 1 To 5
            NewRequest()
            Assert.False(Membership.ValidateUser(login, "wrong" & i))
        Next
        NewRequest()
        ' GetUser with False reads the user without marking it online; IsLockedOut is now set, and
        ' even the right password fails until UnlockUser.
        Assert.True(Membership.GetUser(login, False).IsLockedOut)
        NewRequest()
        Assert.False(Membership.ValidateUser(login, "Changed#456"))

        NewRequest()
        Assert.True(Membership.Provider.UnlockUser(login))
        NewRequest()
        Assert.True(Membership.ValidateUser(login, "Changed#456"))
    End Sub

    <Fact>
    Public Sub UnlockStartsTheFailedAttemptsAgain()
        Dim login As String = NewLogin("unl")
        CreateUser(login, "Secret#123")
        For i As Integer = 1 To 5
            NewRequest()
            Assert.False(Membership.ValidateUser(login, "wrong" & i))
        Next
        NewRequest()
        Assert.True(Membership.GetUser(login, False).IsLockedOut)
        NewRequest()
        Assert.True(Membership.Provider.UnlockUser(login))

        ' one mistyped password after the unlock leaves the account open
        NewRequest()
        ' If unlocking kept the earlier five failures, this would be a sixth and the account would
        ' stay locked; the right password passing next shows the count started over.
        Assert.False(Membership.ValidateUser(login, "wrong6"))
        NewRequest()
        Assert.True(Membership.ValidateUser(login, "Secret#123"))
    End Sub

    <Fact>
    Public Sub CreateRefusesDuplicatesAndShortPasswords()
        Dim login As String = NewLogin("dup")
        CreateUser(login, "Secret#123")

        NewRequest()
        Dim status As MembershipCreateStatus
        ' Same login with a new e-mail, so only the login clashes.
        Membership.CreateUser(login, "Secret#123", NewLogin("o") & "@example.test", "NOQUESTIONSET", "answer1", True, Nothing, status)
        Assert.Equal(MembershipCreateStatus.DuplicateUserName, status)

        NewRequest()
        Membership.CreateUser(NewLogin("oth"), "Secret#123", login & "@example.test", "NOQUESTIONSET", "answer1", True, Nothing, status)
        Assert.Equal(MembershipCreateStatus.DuplicateEmail, status)

        NewRequest()
        ' A three-character password is refused with InvalidPassword.
        Membership.CreateUser(NewLogin("sht"), "abc", NewLogin("s") & "@example.test", "NOQUESTIONSET", "answer1", True, Nothing, status)
        Assert.Equal(MembershipCreateStatus.InvalidPassword, status)
    End Sub

    <Fact>
    Public Sub ChangePasswordRefusesSamePasswordAndWrongOldPassword()
        Dim login As String = NewLogin("chg")
        CreateUser(login, "Secret#123")
        NewRequest()
        ' A wrong old password returns False, while reusing the current password throws
        ' ProviderException: the two refusals take different paths.
        Assert.False(Membership.Provider.ChangePassword(login, "bad-old", "Other#789"))
        NewRequest()
        Assert.Throws(Of System.Configuration.Provider.ProviderException)(Function() Membership.Provider.ChangePassword(login, "Secret#123", "Secret#123"))
    End Sub

    <Fact>
    Public Sub FindUsersByNameOrEmailCountsEveryMatchNotOnlyThePage()
        Dim prefix As String = NewLogin("fnd")
        For i As Integer = 1 To 3
            CreateUser(prefix & i, "Secret#123")
        Next
        Dim total As Integer
        NewRequest()
        ' % is the wildcard; page 0 of size 2 returns two of the three users, yet total counts all
        ' three.
        Assert.Equal(2, Membership.FindUsersByName(prefix & "%", 0, 2, total).Count)
        Assert.Equal(3, total)
        NewRequest()
        ' Each e-mail starts with its login, so the same prefix matches; page 1 of size 2 holds
        ' the third user alone, 3 - 2 = 1.
        Assert.Equal(1, Membership.FindUsersByEmail(prefix & "%", 1, 2, total).Count)
        Assert.Equal(3, total)
    End Sub

    <Fact>
    Public Sub UnknownOrUnapprovedUserIsNotValid()
        NewRequest()
        ' A login that was never created fails validation.
        Assert.False(Membership.ValidateUser(NewLogin("nobody"), "Secret#123"))

        Dim login As String = NewLogin("apr")
        NewRequest()
        Dim status As MembershipCreateStatus
        ' isApproved is False: creation succeeds, but the right password still does not validate.
        Membership.CreateUser(login, "Secret#123", login & "@example.test", "NOQUESTIONSET", "answer1", False, Nothing, status)
        Assert.Equal(MembershipCreateStatus.Success, status)
        NewRequest()
        Assert.False(Membership.ValidateUser(login, "Secret#123"))
    End Sub

End Class
