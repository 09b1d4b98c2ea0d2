' Contract for a user's profile data, covering identity, contact and login names, two image
' strings, company, owner and location numbers, and system and Windows user flags. BirthDate is
' nullable, so it can be left unset, and ToString is redeclared so implementers must supply a text
' form.
Imports System
Imports System.DateTime
Imports System.Object
Imports DrataVia.DataMapper.DMPAttributes

Namespace Interfaces
    Public Interface IUserInfo
        Property Id() As Integer
        Property Guid() As String
        Property Email() As String
        Property FullName() As String
        Property Login() As String
        Property WinLogon() As String
        Property Image1() As String
        Property Image2() As String
        Property Company() As String
        Property Owner() As Integer
        Property Location() As Integer
        Property SystemUser() As Boolean
        Property WinUser() As Boolean
        Property BirthDate() As Nullable(Of Date)
        Function Equals(ByVal obj As Object) As Boolean
        Overloads Function ToString() As String
    End Interface
End Namespace
