' Abstract role-management provider covering roles and role groups: creation, lookup, update,
' deletion, and membership methods that take one id plus a list of ids of another kind. Lists take
' sort criteria, a filter, a page size and a start row. Count methods take the same filter type,
' so a caller can fetch one page and also get the total.
Imports System.Configuration.Provider
Imports DrataVia.Objects.Interfaces
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.DataMapper.DMPAttributes.Interfaces

''' <summary>
''' Inheriting the configuration ProviderBase means implementations also receive the standard
''' Initialize call with a name and a settings collection.
''' </summary>
Public MustInherit Class RoleManagerProvider
    Inherits ProviderBase

    ' Role
    Public MustOverride Function GetRoleObject() As IRole
    ''' <summary>
    ''' GetRoleObject and GetRoleGroupObject take no input and return only an interface, so callers
    ''' can obtain an instance without referencing the implementation class.
    ''' </summary>
    Public MustOverride Function GetRoleGroupObject() As IRoleGroup
    Public MustOverride Function AddRole(ByVal RoleInfo As IRole) As Integer
    Public MustOverride Function AppendRolestoUser(ByVal UserId As Integer, ByVal RoleIds As List(Of Integer)) As Boolean
    Public MustOverride Function AppendUsersToRole(ByVal RoleId As Integer, ByVal UserIds As List(Of Integer)) As Boolean
    Public MustOverride Function DeleteRole(ByVal RoleId As Integer) As Boolean
    ''' <summary>
    ''' Get and Find take a list of property names to preload with the result; Find matches a named
    ''' property against an untyped value.
    ''' </summary>
    Public MustOverride Function GetRole(ByVal Id As Integer, ByVal PreloadProperties As List(Of String)) As IRole
    Public MustOverride Function FindRole(ByVal PropertyName As String, ByVal PropertyValue As Object, ByVal PreloadProperties As List(Of String)) As IRole
    ''' <summary>
    ''' Takes the user by name rather than by numeric id, unlike ListUserRoleGroups, plus an
    ''' IncludeRoleGroupMembers flag.
    ''' </summary>
    Public MustOverride Function ListUserRoles(ByVal UserName As String, ByVal IncludeRoleGroupMembers As Boolean) As IEnumerable(Of IRole)
    Public MustOverride Function RemoveRolesFromUser(ByVal UserId As Integer, ByVal RoleIds As List(Of Integer)) As Boolean
    Public MustOverride Function RemoveUsersFromRole(ByVal RoleId As Integer, ByVal UserIds As List(Of Integer)) As Boolean
    Public MustOverride Function UpdateRole(ByVal RoleInfo As IRole) As Boolean
    Public MustOverride Function ListRoles(ByVal SortFields As List(Of ISortCriteria),
                        ByVal ListFilter As FilterItem,
                        ByVal MaximumRows As Integer,
                        ByVal StartRowIndex As Integer,
                        ByVal PreloadProperties As List(Of String)) As IEnumerable(Of IRole)
    Public MustOverride Function CountRoles(ByVal ListFilter As FilterItem) As Integer


    ' Role Group
    Public MustOverride Function AddRoleGroup(ByVal RoleGroupInfo As IRoleGroup) As Integer
    ''' <summary>
    ''' The role-group membership methods follow the role ones: one target id, a List of Integer
    ''' ids, and a Boolean result.
    ''' </summary>
    Public MustOverride Function AppendRoleGroupstoUser(ByVal UserId As Integer, ByVal RoleGroupIds As List(Of Integer)) As Boolean
    Public MustOverride Function AppendRolesToRoleGroup(ByVal RoleGroupId As Integer, ByVal RoleIds As List(Of Integer)) As Boolean
    Public MustOverride Function AppendUsersToRoleGroup(ByVal RoleGroupId As Integer, ByVal UserIds As List(Of Integer)) As Boolean
    Public MustOverride Function DeleteRoleGroup(ByVal Id As Integer) As Boolean
    Public MustOverride Function ListRolesinGroup(ByVal RoleGroupId As Integer) As IEnumerable(Of IRole)
    Public MustOverride Function ListUserRoleGroups(ByVal UserId As Integer) As IEnumerable(Of IRoleGroup)
    Public MustOverride Function RemoveRoleGroupsFromUser(ByVal UserId As Integer, ByVal RoleGroupIds As List(Of Integer)) As Boolean
    Public MustOverride Function RemoveRolesFromRoleGroup(ByVal RoleGroupId As Integer, ByVal RoleIds As List(Of Integer)) As Boolean
    Public MustOverride Function RemoveUsersFromRoleGroup(ByVal RoleGroupId As Integer, ByVal UserIds As List(Of Integer)) As Boolean
    Public MustOverride Function UpdateRoleGroup(ByVal RoleGroupInfo As IRoleGroup) As Boolean
    Public MustOverride Function GetRoleGroup(ByVal Id As Integer, ByVal PreloadProperties As List(Of String)) As IRoleGroup
    Public MustOverride Function FindRoleGroup(ByVal PropertyName As String, ByVal PropertyValue As Object, ByVal PreloadProperties As List(Of String)) As IRoleGroup
    Public MustOverride Function ListRoleGroups(ByVal SortFields As List(Of ISortCriteria),
                           ByVal ListFilter As FilterItem,
                           ByVal MaximumRows As Integer,
                           ByVal StartRowIndex As Integer,
                           ByVal PreloadProperties As List(Of String)) As IEnumerable(Of IRoleGroup)
    ''' <summary>
    ''' CountRoleGroups pairs with ListRoleGroups the way CountRoles pairs with ListRoles.
    ''' </summary>
    Public MustOverride Function CountRoleGroups(ByVal ListFilter As FilterItem) As Integer

End Class
