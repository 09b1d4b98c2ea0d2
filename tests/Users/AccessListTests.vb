Imports System.Web.Security
Imports DrataVia.AccessManagement
Imports DrataVia.AccessManagement.RoleManager
Imports DrataVia.Objects.Interfaces
Imports Xunit

''' <summary>
''' Access lists ("12;p3;u5": role ids, p+role group ids, u+user ids, -2 registered users,
''' -6 anonymous) answered by Security through the access control provider it finds
''' (WFFAccessControlProvider).
''' </summary>
Public Class AccessListTests
    Inherits UsersTest

    <Fact>
    Public Sub RolesGroupsAndUsersInAccessLists()
        Dim login As String = NewLogin("acl")
        Dim userId As Integer = CInt(CreateUser(login, "Secret#123").ProviderUserKey)
        Dim otherId As Integer = CInt(CreateUser(NewLogin("aco"), "Secret#123").ProviderUserKey)
        Dim role As IRole = NewRole(NewLogin("AclRole"))
        Dim groupRole As IRole = NewRole(NewLogin("AclGroupRole"))
        Dim otherRole As IRole = NewRole(NewLogin("AclOther"))
        Dim group As IRoleGroup = NewRoleGroup(NewLogin("AclGroup"), New List(Of Integer) From {groupRole.Id})
        Dim emptyGroup As IRoleGroup = NewRoleGroup(NewLogin("AclEmpty"), New List(Of Integer))

        NewRequest()
        Roles.AddUserToRole(login, role.Name)
        RoleGroupManagement.AppendUsersToRoleGroup(group.Id, New List(Of Integer) From {userId})

        NewRequest()
        Assert.True(Security.IsUserInRoles(login, String.Format("{0};p{1};u{2}", otherRole.Id, emptyGroup.Id, userId)))
        Assert.True(Security.IsUserInRoles(login, String.Format("{0};{1}", otherRole.Id, role.Id)))
        Assert.True(Security.IsUserInRoles(login, "p" & group.Id))
        Assert.False(Security.IsUserInRoles(login, String.Format("{0};u{1}", otherRole.Id, otherId)))

        Assert.True(Security.IsUserInAllRoles(login, String.Format("{0};{1}", role.Id, groupRole.Id)))
        Assert.False(Security.IsUserInAllRoles(login, String.Format("{0};{1}", role.Id, otherRole.Id)))

        Dim ids As IEnumerable(Of Integer) = Security.GetUserIds(String.Format("{0};p{1}", role.Id, group.Id))
        Assert.Contains(userId, ids)
        Assert.DoesNotContain(otherId, ids)
    End Sub

    <Fact>
    Public Sub RegisteredAndAnonymousLevels()
        Dim login As String = NewLogin("lvl")
        CreateUser(login, "Secret#123")

        NewRequest()
        Assert.True(Security.IsUserInRoles(login, "-2"))
        Assert.False(Security.IsUserInRoles(login, "-6"))
        Assert.False(Security.IsUserInRoles(String.Empty, "-2"))

        ' the current-request form of the base provider (the portal's own provider, chosen first
        ' when the portal is loaded, also asks for a licence): a signed-in user is registered,
        ' nobody is anonymous
        Dim provider As New DrataVia.BaseProviders.WFFAccessControlProvider()
        NewRequest(login)
        Assert.True(provider.IsInRoles("-2"))
        Assert.False(provider.IsInRoles("-6"))
        NewRequest(String.Empty)
        Assert.False(provider.IsInRoles("-2"))
        Assert.True(provider.IsInAllRoles("-6"))
        Assert.False(provider.IsInAllRoles("-2"))
    End Sub

    <Fact>
    Public Sub AllOfTestForTheSignedInUser()
        Dim login As String = NewLogin("all")
        CreateUser(login, "Secret#123")
        Dim role As IRole = NewRole(NewLogin("AllRole"))
        Dim otherRole As IRole = NewRole(NewLogin("AllOther"))
        NewRequest()
        Roles.AddUserToRole(login, role.Name)

        ' the current-request form answers for the signed-in user, not for a blank name
        Dim provider As New DrataVia.BaseProviders.WFFAccessControlProvider()
        NewRequest(login)
        Assert.True(provider.IsInAllRoles(role.Id.ToString()))
        Assert.True(provider.IsInAllRoles(String.Format("{0};-2", role.Id)))
        Assert.False(provider.IsInAllRoles(String.Format("{0};{1}", role.Id, otherRole.Id)))
    End Sub

    <Fact>
    Public Sub CustomRoleManagerTestsTheSignedInUserForABlankName()
        Dim login As String = NewLogin("crm")
        CreateUser(login, "Secret#123")
        Dim role As IRole = NewRole(NewLogin("CrmRole"))
        NewRequest()
        Roles.AddUserToRole(login, role.Name)

        ' with the custom role manager on, a blank user name stands for the signed-in user
        Setting("WFFramework.CustomRoleManager", "true")
        Try
            Dim provider As New DrataVia.BaseProviders.WFFAccessControlProvider()
            NewRequest(login)
            Assert.True(provider.IsUserInAllRoles(String.Empty, role.Id.ToString()))
        Finally
            RestoreSettings()
        End Try
    End Sub

    <Fact>
    Public Sub MissingRoleGroupGrantsNobody()
        Dim login As String = NewLogin("nog")
        CreateUser(login, "Secret#123")

        ' a "p" entry naming no role group matches nobody, as in the other access paths
        NewRequest()
        Assert.False(Security.IsUserInRoles(login, "p" & Integer.MaxValue))
    End Sub

    <Fact>
    Public Sub EmptyListGrantsEveryone()
        NewRequest()
        Assert.True(Security.IsUserInRoles("whoever", String.Empty))
        Assert.True(Security.IsInRoles(String.Empty))
    End Sub

End Class
