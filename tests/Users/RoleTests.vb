' Creates users, roles and role groups through the test base and checks membership as
' System.Web.Security.Roles reports it. A user reaches a role either directly, through
' Roles.AddUserToRole, or by being appended to a role group that holds the role, and IsUserInRole
' and GetRolesForUser count both.
Imports System.Web.Security
Imports DrataVia.AccessManagement.RoleManager
Imports DrataVia.Objects.Interfaces
Imports Xunit

''' <summary>
''' Roles and role groups kept by WFRoleManagerProvider, answered by WFRoleProvider through
''' System.Web.Security.Roles.
''' </summary>
Public Class RoleTests
    Inherits UsersTest

    <Fact>
    Public Sub UserInRoleAndInRoleGroup()
        Dim login As String = NewLogin("rol")
        Dim user As MembershipUser = CreateUser(login, "Secret#123")
        Dim direct As IRole = NewRole(NewLogin("Direct"))
        Dim viaGroup As IRole = NewRole(NewLogin("ViaGroup"))
        Dim other As IRole = NewRole(NewLogin("Other"))
        Dim group As IRoleGroup = NewRoleGroup(NewLogin("Group"), New List(Of Integer) From {viaGroup.Id})

        ' Changes are made in one request and checked in a later one, as the site would ask.
        NewRequest()
        Roles.AddUserToRole(login, direct.Name)
        RoleGroupManagement.AppendUsersToRoleGroup(group.Id, New List(Of Integer) From {CInt(user.ProviderUserKey)})

        NewRequest()
        Assert.True(Roles.IsUserInRole(login, direct.Name))
        ' IsUserInRole answers for a role's id given as text as well as for its name.
        Assert.True(Roles.IsUserInRole(login, direct.Id.ToString()))
        Assert.True(Roles.IsUserInRole(login, viaGroup.Name))
        Assert.False(Roles.IsUserInRole(login, other.Name))

        ' GetRolesForUser lists role ids as text, not names; these include the role reached
        ' through the group and -2, the registered users' level.
        Dim userRoles As String() = Roles.GetRolesForUser(login)
        Assert.Contains(direct.Id.ToString(), userRoles)
        Assert.Contains(viaGroup.Id.ToString(), userRoles)
        Assert.DoesNotContain(other.Id.ToString(), userRoles)
        Assert.Contains("-2", userRoles)
    End Sub

    <Fact>
    Public Sub RemovedUserLeavesRole()
        Dim login As String = NewLogin("rem")
        CreateUser(login, "Secret#123")
        Dim role As IRole = NewRole(NewLogin("Temp"))

        NewRequest()
        Roles.AddUserToRole(login, role.Name)
        ' GetUsersInRole returns logins, and an empty array once the user is removed.
        Assert.Equal(New String() {login}, Roles.GetUsersInRole(role.Name))
        Roles.RemoveUserFromRole(login, role.Name)
        Assert.Empty(Roles.GetUsersInRole(role.Name))
    End Sub

    <Fact>
    Public Sub RoleNamesAreUniquePerOwner()
        Dim name As String = NewLogin("Uniq")
        NewRole(name)
        NewRequest()
        ' NewRole gives both roles owner 0, so the second role with the same name is refused;
        ' ThrowsAny accepts any exception type, and only its message is checked.
        Assert.Contains("must be unique", Assert.ThrowsAny(Of Exception)(Function() NewRole(name)).Message)
    End Sub

End Class
