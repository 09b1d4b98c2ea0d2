' Provides one shared entry point for finding, adding, updating, deleting and listing IUserBase
' records through a UserBaseProvider chosen in the web configuration. Every public member goes
' through the private Provider property, which builds the provider from the
' "DrataVia/UserBaseProvider" section on first use and keeps it in _provider for the life of the
' application domain. Lookups by name fall back across WinLogon and Login depending on whether
' Windows authentication is on. Writes raise a SecurityTools event, and AddUser runs the license
' user-limit check before anything is written.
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
Public Module UserBaseManager

#Region " Private Members "

    ''' <summary>
    ''' Guards the one-time creation of _provider, so only one thread at a time runs the creation
    ''' code.
    ''' </summary>
    Private _lock As New Object
    ''' <summary>
    ''' Stays Nothing until Provider first succeeds; if creation throws or yields Nothing, it is
    ''' still or again Nothing and the next access tries again.
    ''' </summary>
    Private _provider As UserBaseProvider = Nothing

    Private ReadOnly Property Provider() As UserBaseProvider
        Get

            'get a reference to the _provider
            If _provider IsNot Nothing Then
                Return _provider
            End If

            'lock the thread
            'check the provider a second time
            'initialize the provider
            SyncLock (_lock)
                ' Checked again inside the lock so that a thread which waited while another built
                ' the provider reuses that instance instead of creating a second one.
                If _provider Is Nothing Then
                    'get the provider configuration
                    Dim providerSection As UserBaseProviderSection = CType(WebConfigurationManager.GetWebApplicationSection("DrataVia/UserBaseProvider"), UserBaseProviderSection)

                    'load the default UserBaseProvider if one is not specified
                    Dim typeName As String = "DrataVia.BaseProviders.WFUserBaseProvider, DrataVia.BaseProviders"
                    ' With no configuration section, the hard-coded WFUserBaseProvider type is
                    ' loaded.
                    If providerSection IsNot Nothing Then
                        typeName = providerSection.Provider
                    End If

                    'parse out the type name if a fully qualified type is returned
                    Dim name As String = typeName
                    ' The text before the first comma becomes the provider name, e.g.
                    ' "DrataVia.BaseProviders.WFUserBaseProvider, DrataVia.BaseProviders" gives
                    ' "DrataVia.BaseProviders.WFUserBaseProvider"; a string with no comma, or one
                    ' that starts with a comma, is used whole, and the full typeName is still
                    ' passed as the type.
                    If name.IndexOf(",") > 0 Then
                        name = name.Substring(0, name.IndexOf(","))
                    End If

                    'instantiate the provider specified in the config
                    _provider = CType(System.Web.Configuration.ProvidersHelper.InstantiateProvider(New ProviderSettings(name, typeName), GetType(UserBaseProvider)), UserBaseProvider)

                    'if the instance is null throw an exception
                    If (_provider Is Nothing) Then
                        Throw New Exception(String.Format("Failed to load UserBase provider [{0}]", typeName))
                    End If

                End If
            End SyncLock

            'return the instance
            Return _provider
        End Get
    End Property

#End Region

#Region " Methods Exposing Provider Features "

    Public ReadOnly Property CurrentUser As IUserBase
        Get
            ' An anonymous request gets Nothing; an authenticated user is matched by WinLogon
            ' under Windows authentication, with the identity name passed through
            ' GetWinLogonString, and otherwise by Login with the raw identity name.
            If HttpContext.Current.User Is Nothing Then
                Return Nothing
            End If

            If Not HttpContext.Current.User.Identity.IsAuthenticated Then Return Nothing

            If Settings.IsWindowsAuthentication Then
                Return Provider.FindUser("WinLogon", Library.User.GetWinLogonString(HttpContext.Current.User.Identity.Name), Nothing)
            Else
                Return Provider.FindUser("Login", HttpContext.Current.User.Identity.Name, Nothing)
            End If
        End Get
    End Property
    Public Function GetUserObject() As IUserBase
        Return Provider.GetUserObject()
    End Function
    ''' <summary>
    ''' Loads the user through GetUser by Id; with FailNotFound, a missing record or one whose Id is
    ''' 0 throws CustomException, and without it a missing record gives an empty string.
    ''' </summary>
    Public Function GetUserName(ByVal UserId As Integer, ByVal FailNotFound As Boolean) As String
        Dim userInfo As IUserBase = GetUser(UserId.ToString)

        If FailNotFound Then
            If userInfo Is Nothing OrElse userInfo.Id = 0 Then
                Throw New CustomException(String.Format("UserBase information could not be retrieved for id {0}", UserId), "UserBase.GetUserName")
            End If
        End If

        If userInfo Is Nothing Then Return String.Empty

        ' Picks the first usable name: WinLogon under Windows authentication when not blank, then
        ' Login when not blank, else WinLogon as it stands; e.g. Windows authentication with a
        ' blank WinLogon and Login "jdoe" returns ParseNumericLogin("jdoe").
        If Settings.IsWindowsAuthentication AndAlso Not String.IsNullOrWhiteSpace(userInfo.WinLogon) Then
            Return Library.User.ParseNumericLogin(userInfo.WinLogon)
        End If

        If Not String.IsNullOrWhiteSpace(userInfo.Login) Then
            Return Library.User.ParseNumericLogin(userInfo.Login)
        End If

        Return Library.User.ParseNumericLogin(userInfo.WinLogon)
    End Function
    ''' <summary>
    ''' A Username that Validation.IsInt32 accepts is parsed as a record Id, so "42" loads user 42
    ''' and never goes through name matching.
    ''' </summary>
    Public Function GetUser(Username As String, Optional PreloadProperties As List(Of String) = Nothing, Optional ByVal FailNotFound As Boolean = False) As IUserBase
        Dim userInfo As IUserBase = Nothing

        If Validation.IsInt32(Username) Then

            userInfo = Provider.GetUser(Integer.Parse(Username), PreloadProperties)
        Else

            ' Name lookups stop at the first hit: WinLogon after GetWinLogonString (Windows
            ' authentication only), then Login, then the unchanged value as WinLogon.
            If Settings.IsWindowsAuthentication Then
                userInfo = FindUser("WinLogon", Library.User.GetWinLogonString(Username), PreloadProperties)
            End If
            If userInfo Is Nothing Then
                userInfo = FindUser("Login", Username, PreloadProperties)
            End If
            If userInfo Is Nothing Then
                userInfo = FindUser("WinLogon", Username, PreloadProperties)
            End If
        End If

        ' Without FailNotFound the caller must handle a Nothing result.
        If FailNotFound Then
            If userInfo Is Nothing OrElse userInfo.Id = 0 Then
                Throw New CustomException(String.Format("UserBase information could not be retrieved for {0}", Username), "UserBase.GetUser")
            End If
        End If

        Return userInfo
    End Function
    Public Function FindUser(PropertyName As String, PropertyValue As String) As IUserBase
        Return Provider.FindUser(PropertyName, PropertyValue, Nothing)
    End Function
    Public Function FindUser(PropertyName As String, PropertyValue As String, PreloadProperties As List(Of String)) As IUserBase
        Return Provider.FindUser(PropertyName, PropertyValue, PreloadProperties)
    End Function
    ''' <summary>
    ''' The license check comes first, so at the limit MaxUsersReached is thrown before any event is
    ''' raised or record added.
    ''' </summary>
    Public Function AddUser(UserInfo As IUserBase) As Integer
        UserLicense.CheckAddUser()

        ' The event text is built from UserInfo as passed in, before the provider adds it.
        SecurityTools.RaiseSecurityEvent("UserBaseManager.AddUser", String.Format("{0}-{1}[{2}]", UserInfo.Id, UserInfo.Login, UserInfo.Email))

        Return Provider.AddUser(UserInfo)
    End Function
    Public Function UpdateUser(UserInfo As IUserBase) As Boolean
        SecurityTools.RaiseSecurityEvent("UserBaseManager.UpdateUser", String.Format("{0}-{1}[{2}]", UserInfo.Id, UserInfo.Login, UserInfo.Email))

        Return Provider.UpdateUser(UserInfo)
    End Function
    ''' <summary>
    ''' An Id with no record, or whose record has Id 0, reports True without calling the provider;
    ''' for a real record the event is raised before the provider deletes it.
    ''' </summary>
    Public Function DeleteUser(ByVal UserId As Integer) As Boolean
        Dim userInfo As IUserBase = GetUser(UserId.ToString)

        If userInfo Is Nothing OrElse userInfo.Id = 0 Then
            Return True
        Else
            SecurityTools.RaiseSecurityEvent("UserBaseManager.DeleteUser", String.Format("{0}-{1}[{2}]", userInfo.Id, userInfo.Login, userInfo.Email))

            Return Provider.DeleteUser(UserId)
        End If
    End Function
    Public Function ListUsers(Optional SortFields As List(Of ISortCriteria) = Nothing, Optional ByVal ListFilter As DMPAttributes.FilterItem = Nothing, Optional ByVal MaximumRows As Integer = 0, Optional ByVal StartRowIndex As Integer = 0, Optional ByVal PreloadProperties As List(Of String) = Nothing) As IEnumerable(Of IUserBase)

        ' All arguments pass through unchanged; what zero rows or index mean is up to the
        ' provider.
        Return Provider.ListUsers(SortFields, ListFilter, MaximumRows, StartRowIndex, PreloadProperties)
    End Function

#End Region

End Module
End Namespace
