' Provides one shared entry point for IUserInfo records, backed by a UserInfoProvider from the
' "DrataVia/UserInfoProvider" section that is built once under this module's own lock. Add, update
' and delete call the provider first and raise the security event afterwards, so an event is
' written only when the provider call did not throw. Besides single-record access, the module
' offers listing with an enabled-only switch, counting, a name search with owner scoping, and the
' provider's list of online users. AddUser enforces the license user limit before adding.
Imports DrataVia.Objects
Imports DrataVia.Objects.Interfaces
Imports DrataVia.Library
Imports DrataVia.Monitoring
Imports DrataVia.DataMapper
Imports DrataVia.DataMapper.DMPAttributes.Interfaces
Imports DrataVia.Providers
Imports System.Configuration
Imports System.Web.Configuration
Imports System.Web
Imports System.Web.Security
Imports System.Threading

Namespace AdvancedManagement
Public Module UserInfoManager

#Region " Private Members "

    ''' <summary>
    ''' This lock and cache are separate from UserBaseManager's, so each module builds and holds its
    ''' own provider.
    ''' </summary>
    Private _lock As New Object
    Private _provider As UserInfoProvider = Nothing

    Private ReadOnly Property Provider() As UserInfoProvider
        Get

            'get a reference to the _provider
            If _provider IsNot Nothing Then
                Return _provider
            End If

            'lock the thread
            'check the provider a second time
            'initialize the provider
            SyncLock (_lock)
                ' Checked again under the lock so that concurrent first calls create only one
                ' provider instance.
                If _provider Is Nothing Then
                    'get the provider configuration
                    Dim providerSection As UserInfoProviderSection = CType(WebConfigurationManager.GetWebApplicationSection("DrataVia/UserInfoProvider"), UserInfoProviderSection)

                    'load the default UserInfoProvider if one is not specified
                    Dim typeName As String = "DrataVia.BaseProviders.WFUserInfoProvider, DrataVia.BaseProviders"
                    If providerSection IsNot Nothing Then
                        typeName = providerSection.Provider
                    End If

                    'parse out the type name if a fully qualified type is returned
                    Dim name As String = typeName
                    ' Strips the assembly part to form the provider name, e.g. "X.Y, Asm" gives
                    ' "X.Y", while the whole typeName stays the type to load.
                    If name.IndexOf(",") > 0 Then
                        name = name.Substring(0, name.IndexOf(","))
                    End If

                    'instantiate the provider specified in the config
                    _provider = CType(System.Web.Configuration.ProvidersHelper.InstantiateProvider(New ProviderSettings(name, typeName), GetType(UserInfoProvider)), UserInfoProvider)

                    'if the instance is null throw an exception
                    If (_provider Is Nothing) Then
                        Throw New Exception(String.Format("Failed to load UserInfo provider [{0}]", typeName))
                    End If

                End If
            End SyncLock

            'return the instance
            Return _provider
        End Get
    End Property

#End Region

#Region " Methods Exposing Provider Features "

    Public ReadOnly Property CurrentUser As IUserInfo
        Get
            ' Each guard returns Nothing: outside a request, with no principal, or when the user
            ' is not authenticated. Only then is the provider asked, by WinLogon after
            ' GetWinLogonString or by the raw Login.
            If System.Web.HttpContext.Current Is Nothing Then
                Return Nothing
            ElseIf System.Web.HttpContext.Current.User Is Nothing Then
                Return Nothing
            ElseIf Not System.Web.HttpContext.Current.User.Identity.IsAuthenticated Then
                Return Nothing
            ElseIf Settings.IsWindowsAuthentication Then
                Return Provider.FindUser("WinLogon", Library.User.GetWinLogonString(HttpContext.Current.User.Identity.Name),Nothing)
            Else
                Return Provider.FindUser("Login", HttpContext.Current.User.Identity.Name, Nothing)
            End If
        End Get
    End Property
    Public Function GetUserObject() As IUserInfo
        Return Provider.GetUserObject
    End Function
    ''' <summary>
    ''' This overload passes Nothing for PreloadProperties.
    ''' </summary>
    Public Function GetUser(ByVal Id As Integer) As IUserInfo
        Return Provider.GetUser(Id, Nothing)
    End Function
    Public Function GetUser(ByVal Id As Integer, ByVal PreloadProperties As List(Of String)) As IUserInfo
        Return Provider.GetUser(Id, PreloadProperties)
    End Function

    Public Function FindUser(PropertyName As String, PropertyValue As String) As IUserInfo
        Return Provider.FindUser(PropertyName, PropertyValue, Nothing)
    End Function
    Public Function FindUser(PropertyName As String, PropertyValue As String, PreloadProperties As List(Of String)) As IUserInfo
        Return Provider.FindUser(PropertyName, PropertyValue, PreloadProperties)
    End Function
    ''' <summary>
    ''' The license check throws MaxUsersReached before the provider is called; the returned Id
    ''' comes from the provider, and the event is raised only after AddUser returns.
    ''' </summary>
    Public Function AddUser(UserInfo As IUserInfo) As Integer
        UserLicense.CheckAddUser()

        Dim newId As Integer = Provider.AddUser(UserInfo)

        SecurityTools.RaiseSecurityEvent("UserInfoManager.AddUser", String.Format("{0}-{1}[{2}]", UserInfo.Id, UserInfo.FullName, UserInfo.Email))

        Return newId
    End Function
    Public Function UpdateUser(ByVal UserInfo As IUserInfo) As Boolean
        ' The provider's result is returned as is, and the event is raised whether it reports True
        ' or False.
        Dim updateResult As Boolean = Provider.UpdateUser(UserInfo)

        SecurityTools.RaiseSecurityEvent("UserInfoManager.UpdateUser", String.Format("{0}-{1}[{2}]", UserInfo.Id, UserInfo.FullName, UserInfo.Email))

        Return updateResult
    End Function
    ''' <summary>
    ''' An Id with no record counts as already deleted and returns True; the event uses the record
    ''' loaded before deletion, since it cannot be read afterwards.
    ''' </summary>
    Public Function DeleteUser(ByVal UserId As Integer) As Boolean
        Dim userInfo As IUserInfo = GetUser(UserId)

        If userInfo Is Nothing OrElse userInfo.Id = 0 Then
            Return True
        Else
            Dim delResult As Boolean = Provider.DeleteUser(UserId)

            SecurityTools.RaiseSecurityEvent("UserInfoManager.DeleteUser", String.Format("{0}-{1}[{2}]", userInfo.Id, userInfo.FullName, userInfo.Email))

            Return delResult
        End If
    End Function
    ''' <summary>
    ''' enabledOnly defaults to True and is handed to the provider along with the paging and preload
    ''' arguments.
    ''' </summary>
    Public Function ListUsers(Optional SortFields As List(Of ISortCriteria) = Nothing,
                              Optional ByVal ListFilter As DMPAttributes.FilterItem = Nothing,
                              Optional ByVal MaximumRows As Integer = 0,
                              Optional ByVal StartRowIndex As Integer = 0,
                              Optional ByVal PreloadProperties As List(Of String) = Nothing,
                              Optional enabledOnly As Boolean = True) As IEnumerable(Of IUserInfo)

        Return Provider.ListUsers(SortFields, ListFilter, MaximumRows, StartRowIndex, PreloadProperties,enabledOnly)
    End Function

    Public Function CountUsers(ListFilter As DMPAttributes.FilterItem,
                              enabledOnly As Boolean) As Integer

        Return Provider.CountUsers(ListFilter, enabledOnly)
    End Function

    'added for Client Adapter usage
    Public Function FindUsers(userName As String, Optional maximumRows As Integer = 0, Optional startRowIndex As Integer = 0, Optional ownerId As Integer = 0, Optional includeGlobal As Boolean = False) As IEnumerable(Of IUserInfo)

        ' Results are always sorted by FullName and requested with enabledOnly set to True.
        Dim s As List(Of ISortCriteria) = Sort.CreateSortList("FullName")

        ' Matches users whose FullName contains userName.
        Dim userFilter = Filter.CreateFilter(Expressions.CreateFilter("FullName", IListFilter.CompareType.Contains, userName, True))
        ' An ownerId of 0 means no owner restriction; otherwise Owner must equal ownerId, and
        ' includeGlobal ORs in Owner = -1, e.g. ownerId 5 with includeGlobal gives FullName
        ' contains the name AND (Owner = 5 OR Owner = -1).
        If Not ownerId = 0 Then

            Dim ownerFilter = Filter.CreateFilter(Expressions.CreateFilter("Owner", IListFilter.CompareType.EqualTo, ownerId, True))
            ' When ownerId is already -1 the extra OR would repeat the same test, so it is left
            ' out.
            If includeGlobal AndAlso ownerId <> -1 Then
                ownerFilter.OrFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("Owner", IListFilter.CompareType.EqualTo, -1)))
            End If
            userFilter.AndFilter.Add(ownerFilter)
        End If

        Return Provider.ListUsers(s, userFilter, maximumRows, startRowIndex, Nothing,True)
    End Function

    Public Function GetUsersOnline() As IEnumerable(Of IUserInfo)

        Return Provider.GetUsersOnline()
    End Function

#End Region

End Module
End Namespace
