' Abstract provider for IUserInfo users covering create, read, update, delete, filtered paged
' listing, counting and a list of online users. Listing and counting each take an enabledOnly
' option, and CountUsers also has an overload without it.
Imports System.Configuration.Provider
Imports DrataVia.Objects.Interfaces
Imports DrataVia.DataMapper.DMPAttributes.Interfaces
Imports DrataVia.DataMapper.DMPAttributes

Public MustInherit Class UserInfoProvider
    Inherits ProviderBase

    Public MustOverride Function GetUserObject() As IUserInfo
    Public MustOverride Function GetUser(ByVal Id As Integer, ByVal PreloadProperties As List(Of String)) As IUserInfo
    Public MustOverride Function FindUser(ByVal PropertyName As String, ByVal PropertyValue As String, ByVal PreloadProperties As List(Of String)) As IUserInfo
    Public MustOverride Function AddUser(ByVal UserInfo As IUserInfo) As Integer
    Public MustOverride Function UpdateUser(ByVal UserInfo As IUserInfo) As Boolean
    Public MustOverride Function DeleteUser(ByVal UserId As Integer) As Boolean
    ''' <summary>
    ''' Same paging arguments as the other providers, plus enabledOnly; passing the same flag to
    ''' CountUsers keeps the total consistent with the listed page.
    ''' </summary>
    Public MustOverride Function ListUsers( _
                ByVal SortFields As List(Of ISortCriteria), _
                ByVal ListFilter As FilterItem, _
                ByVal MaximumRows As Integer, _
                ByVal StartRowIndex As Integer, _
                ByVal PreloadProperties As List(Of String), _
                ByVal enabledOnly As Boolean _
                ) As IEnumerable(Of IUserInfo)

    Public MustOverride Function CountUsers(ByVal ListFilter As FilterItem) As Integer

    Public MustOverride Function CountUsers(ByVal ListFilter As FilterItem, ByVal enabledOnly As Boolean) As Integer

    ''' <summary>
    ''' GetUsersOnline takes no filter or paging arguments.
    ''' </summary>
    Public MustOverride Function GetUsersOnline() As IEnumerable(Of IUserInfo)
End Class
