' Contract for a role, with identity, name, owner and flag properties plus the users and role
' groups linked to it; IUserBase and IRoleGroup expose the matching lists that point back to
' roles.
Imports System
Imports System.DateTime
Imports System.Object
Imports System.Collections
Imports DrataVia.DataMapper.DMPAttributes

Namespace Interfaces
    Public Interface IRole
        'Fields Property
        Property Id() As Integer
        Property Guid() As String
        Property Name() As String
        Property Owner() As Integer
        Property SystemRole() As Boolean
        Property WinRole() As Boolean
        Property Enabled() As Boolean
        Property Users() As IList(Of IUserBase)
        Property RoleGroups() As IList(Of IRoleGroup)
        Function Equals(ByVal obj As Object) As Boolean
    End Interface
End Namespace
