' Abstract user provider on the configuration provider model, with create, read, update, delete
' and paged listing over IUserBase. ListUsers takes sort criteria, a filter, page size, start row
' and properties to preload. Unlike UserInfoProvider, it has no count or enabled-only option.
Imports System.Configuration.Provider
Imports DrataVia.Objects.Interfaces
Imports DrataVia.DataMapper.DMPAttributes.Interfaces
Imports DrataVia.DataMapper.DMPAttributes

Public MustInherit Class UserBaseProvider
    Inherits ProviderBase

    Public MustOverride Function GetUserObject() As IUserBase
    Public MustOverride Function GetUser(ByVal Id As Integer, ByVal PreloadProperties As List(Of String)) As IUserBase
    ''' <summary>
    ''' FindUser matches a named property against a string value, whereas the role provider's Find
    ''' methods take an Object.
    ''' </summary>
    Public MustOverride Function FindUser(ByVal PropertyName As String, ByVal PropertyValue As String, ByVal PreloadProperties As List(Of String)) As IUserBase
    Public MustOverride Function AddUser(ByVal UserInfo As IUserBase) As Integer
    Public MustOverride Function UpdateUser(ByVal UserInfo As IUserBase) As Boolean
    Public MustOverride Function DeleteUser(ByVal UserId As Integer) As Boolean
    Public MustOverride Function ListUsers( _
                ByVal SortFields As List(Of ISortCriteria), _
                ByVal ListFilter As FilterItem, _
                ByVal MaximumRows As Integer, _
                ByVal StartRowIndex As Integer, _
                ByVal PreloadProperties As List(Of String) _
                ) As IEnumerable(Of IUserBase)
End Class
