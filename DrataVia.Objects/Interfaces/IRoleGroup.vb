' Contract for a group of roles, carrying identity, name, owner and an enabled flag, with lists of
' its member users and of the IRole entries it contains.
Imports System
Imports System.DateTime
Imports System.Object
Imports System.Collections
Imports DrataVia.DataMapper.DMPAttributes

Namespace Interfaces
    Public Interface IRoleGroup
        Property Id() As Integer
        Property Guid() As String
        Property Name() As String
        Property Owner() As Integer
        Property Enabled() As Boolean
        Property Users() As IList(Of IUserBase)
        Property Roles() As IList(Of IRole)

        Function Equals(ByVal obj As Object) As Boolean
    End Interface
End Namespace
