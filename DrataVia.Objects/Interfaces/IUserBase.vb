' Contract for the core user identity, with login names and email plus the roles and role groups
' assigned to the user, matching the Users lists on IRole and IRoleGroup.
Imports System
Imports System.DateTime
Imports System.Object
Imports System.Collections
Imports DrataVia.DataMapper.DMPAttributes

Namespace Interfaces
    Public Interface IUserBase
        'Fields Property
        Property Id() As Integer
        Property Guid() As String
        Property Login() As String
        Property WinLogon() As String
        Property Email() As String
        Property Roles() As IList(Of IRole)
        Property RoleGroups() As IList(Of IRoleGroup)

        Function Equals(ByVal obj As Object) As Boolean
    End Interface
End Namespace
