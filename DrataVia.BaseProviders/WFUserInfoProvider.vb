Imports System.Web.Security
Imports DrataVia.Objects.Interfaces
Imports DrataVia.Providers
Imports DrataVia.Library
Imports DrataVia.DataMapper
Imports DrataVia.DataMapper.DMPAttributes
''' <summary>
''' Same caching and log-then-rethrow pattern as the UserBase provider. In addition, adding checks
''' the licence, and listing and counting can be limited to enabled accounts.
''' </summary>
Public Class WFUserInfoProvider
    Inherits UserInfoProvider
    ''' <summary>
    ''' Creates a new UserInfo information object
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function GetUserObject() As IUserInfo
        Return New DrataVia.Objects.UserInfo()
    End Function


    ''' <summary>
    ''' Returns a list of UserInfos
    ''' </summary>
    ''' <param name="ListFilter"></param>
    ''' <param name="MaximumRows"></param>
    ''' <param name="StartRowIndex"></param>
    ''' <param name="PreloadProperties">List of properties to preload</param>
    ''' <param name="SortFields"></param>
    ''' <remarks></remarks>
    Public Overrides Function ListUsers(SortFields As List(Of Interfaces.ISortCriteria), ListFilter As FilterItem,
                                        MaximumRows As Integer, StartRowIndex As Integer, PreloadProperties As List(Of String), enabledOnly As Boolean) As IEnumerable(Of
        IUserInfo)
        Try
            If enabledOnly = True Then
                '' Pagination with sorting is resource intensive and affects performance. Hence filtering for enabledOnly is done after retrieving the list of users.
                Dim enabledUsers = New List(Of IUserInfo)
                ' Zero rows are requested so the page is not cut before filtering. StartRowIndex
                ' is still applied by the query, so it skips rows before the enabled check.
                Dim enabledList = DBContext.ListItems(Of DrataVia.Objects.UserInfo)(SortFields, ListFilter, String.Empty, 0, StartRowIndex, PreloadProperties, True, Library.CacheManagement.CacheType.Both)
                ' MaximumRows of 0 or less means no limit. For example, with 25 rows fetched, 12
                ' of them enabled, and MaximumRows 10, the first 10 enabled users are returned.
                If MaximumRows > 0 Then
                    enabledUsers = enabledList.Where(Function(userInfo) isEnabled(userInfo)).Take(MaximumRows).Cast(Of IUserInfo).ToList()
                Else
                    enabledUsers = enabledList.Where(Function(userInfo) isEnabled(userInfo)).Cast(Of IUserInfo).ToList()
                End If
                Return enabledUsers

            Else
                ' Without enabledOnly, paging happens entirely in the query.
                Return DBContext.ListItems(Of DrataVia.Objects.UserInfo)(SortFields, ListFilter, String.Empty, MaximumRows, StartRowIndex, PreloadProperties, True, Library.CacheManagement.CacheType.Both)
            End If
        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.ErrorEvent, Me.GetType.FullName & "WFUserInfoProvider.ListUsers",
                                    ex.ToString(), Monitoring.EventCodes.ServerException, Nothing)
            Throw
        End Try

    End Function


    ''' <summary>
    ''' Returns a count of users that match the specified filter
    ''' </summary>
    ''' <param name="ListFilter">Filter to use</param>
    ''' <returns>Count of users</returns>
    Public Overrides Function CountUsers(ListFilter As FilterItem) As Integer
        Try
            ' Counts every row matching the filter, with no enabled check.
            Return DBContext.CountItems(Of DrataVia.Objects.UserInfo)(ListFilter, True, Library.CacheManagement.CacheType.Both)
        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.ErrorEvent, Me.GetType.FullName & ".ListUsers",
                ex.ToString(), Monitoring.EventCodes.ServerException, Nothing)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns a count of users that match the specified filter
    ''' </summary>
    ''' <param name="ListFilter">Filter to use</param>
    ''' <param name="enabledOnly">returns enabled users, if true. Returns disabled users, if false.</param>
    ''' <returns>Count of users</returns>
    Public Overrides Function CountUsers(ListFilter As FilterItem, enabledOnly As Boolean) As Integer
        Try
            If enabledOnly = True Then
                ' Loads every matching user and checks each one. That is one membership lookup per
                ' user not already cached, so the cost grows with the number of users.
                Return DBContext.ListItems(Of DrataVia.Objects.UserInfo)(Nothing, ListFilter, Nothing, 0, 0, Nothing, True, Library.CacheManagement.CacheType.Both).Where(Function(userInfo) isEnabled(userInfo)).ToList().Count
            Else
                ' Counts every user matching the filter, with no enabled check.
                Return CountUsers(ListFilter)
            End If
        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.ErrorEvent, MyBase.GetType().FullName & ".ListUsers", ex.ToString(), Monitoring.EventCodes.ServerException, Nothing)
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Returns False for a null user, a user with neither login, a user unknown to membership, or
    ''' any exception. Exceptions are logged here and not rethrown, so a list or count leaves the
    ''' user out rather than failing.
    ''' </summary>
    Private Function isEnabled(userInfo As Objects.Interfaces.IUserInfo) As Boolean
        Try
            If (userInfo Is Nothing) Then
                Return False
            End If

            '' Checking of the user is enabled in the SQL Server accesses the actual underlying data source unless it is
            '' cached. Membership provider caches the user. Settings caches the derived setting that we are interested in.
            '' So, we donot need a cache of user within userinfo data provider
            Const enabledKey As String = "WBM_{0}_ISENABLED"

            ' For example, user Id 42 gives the key "WBM_42_ISENABLED".
            Dim cacheKey = String.Format(enabledKey, userInfo.Id)
            Dim memberUser As MembershipUser

            ' The check is on presence, not value, so a cached False is also used without another
            ' lookup.
            If (CacheManagement.GetFromCache(cacheKey) IsNot Nothing) Then
                Return If(CBool(CacheManagement.GetFromCache(cacheKey)), True, False)
            End If

            ' Under Windows authentication WinLogon is tried first. Otherwise Login is used,
            ' falling back to WinLogon. Both are normalised the same way stored logins are.
            If Settings.IsWindowsAuthentication AndAlso Not String.IsNullOrWhiteSpace(userInfo.WinLogon) Then
                memberUser = Membership.GetUser(User.ParseNumericLogin(userInfo.WinLogon))
            ElseIf Not String.IsNullOrWhiteSpace(userInfo.Login) Then
                memberUser = Membership.GetUser(User.ParseNumericLogin(userInfo.Login))
            ElseIf Not String.IsNullOrWhiteSpace(userInfo.WinLogon) Then
                memberUser = Membership.GetUser(User.ParseNumericLogin(userInfo.WinLogon))
            Else
                ' A user with no login is reported not enabled, and this result is not cached.
                Return False
            End If

            If (memberUser Is Nothing) Then
                ' A missing membership user is cached as False so repeated checks skip the lookup.
                CacheManagement.SaveToCache(cacheKey, False)
                Return False
            End If

            CacheManagement.SaveToCache(cacheKey, memberUser.IsApproved)
            Return memberUser.IsApproved

        Catch ex As Exception

            Monitoring.Events.Raise(Monitoring.EventTypes.ErrorEvent, MyBase.GetType().FullName & ".isEnabled",
                                    ex.ToString(), Monitoring.EventCodes.ServerException, Nothing)

        End Try

        ' Reached only after an exception.
        Return False

    End Function

    ''' <summary>
    ''' Updates the UserInfo information object
    ''' </summary>
    ''' <param name="UserInfo"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function UpdateUser(UserInfo As IUserInfo) As Boolean
        Try
            DBContext.UpdateItem(UserInfo, Nothing)
            UserCache.ClearUserCache(UserInfo.Id, UserInfo.Login, UserInfo.WinLogon)
        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.ErrorEvent, Me.GetType().FullName & ".UpdateUser", ex.ToString(),
                Monitoring.EventCodes.ServerException, Nothing)
            Throw
        End Try
        Return True
    End Function


    ''' <summary>
    ''' Adds the UserInfo information object
    ''' </summary>
    ''' <param name="UserInfo"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function AddUser(UserInfo As IUserInfo) As Integer
        Try
            'Throws an exception if the user is not licensed
            AccessManagement.UserLicense.CheckAddUser()
            ' Login is normalised before saving so FindUser, which normalises its search value the
            ' same way, finds it. WinLogon is saved as given.
            UserInfo.Login = Library.User.ParseNumericLogin(UserInfo.Login)
            DBContext.AddItem(UserInfo, Nothing)
            Return UserInfo.Id

        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.ErrorEvent, Me.GetType().FullName & ".AddUser", ex.ToString(),
                Monitoring.EventCodes.ServerException, Nothing)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Deletes the UserInfo information object
    ''' </summary>
    ''' <param name="UserId"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function DeleteUser(UserId As Integer) As Boolean
        Try
            ' Same order as the UserBase provider: clear cache by the user's keys, then delete. A
            ' missing user skips the clear but still deletes.
            Dim UserInfo As IUserInfo = Me.GetUser(UserId, Nothing)
            If UserInfo IsNot Nothing Then
                UserCache.ClearUserCache(UserInfo.Id, UserInfo.Login, UserInfo.WinLogon)
            End If
            DataMapper.DBContext.DeleteItem(Of Objects.UserInfo)(UserId.ToString(), String.Empty, False)
            Return True
        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.ErrorEvent, Me.GetType().FullName & ".DeleteUser", ex.ToString(),
                Monitoring.EventCodes.ServerException, Nothing)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns a userinfo object given the id number and optional values to preload
    ''' </summary>
    ''' <param name="Id"></param>
    ''' <param name="PreloadProperties">A list of property names to preload on the user object</param>
    ''' <returns>A userinfo object or nothing</returns>
    ''' <remarks></remarks>
    Public Overrides Function GetUser(Id As Integer, PreloadProperties As List(Of String)) As IUserInfo
        Try
            Return DataMapper.DBContext.GetItem(Of DrataVia.Objects.UserInfo)(Id, String.Empty, PreloadProperties, Library.CacheManagement.CacheType.Both)
        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.ErrorEvent, Me.GetType.FullName & ".GetUser", ex.ToString(),
                Monitoring.EventCodes.ServerException, Nothing)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns a userinfo object based on the property name and value.  Optional valued to preload
    ''' </summary>
    ''' <param name="PropertyName">Property name, usually the login or winlogon</param>
    ''' <param name="PropertyValue">Value to search for</param>
    ''' <param name="PreloadProperties">List of properties to preload on the object</param>
    ''' <returns>UserInfo object or nothing</returns>
    ''' <remarks></remarks>
    Public Overrides Function FindUser(PropertyName As String, PropertyValue As String, PreloadProperties As List(Of String)) As IUserInfo
        ' Only "login" and "winlogon" values are normalised. A null PropertyName throws and is
        ' logged and rethrown.
        Try
            'To retain Backward compatibility, parse only if passing login or winlogon.
            If PropertyName.ToLower() = "login" OrElse PropertyName.ToLower() = "winlogon" Then PropertyValue = Library.User.ParseNumericLogin(PropertyValue)
            Return DBContext.FindItem(Of DrataVia.Objects.UserInfo)(PropertyName, PropertyValue, Nothing, PreloadProperties, Library.CacheManagement.CacheType.Both)
        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.ErrorEvent, Me.GetType.FullName & ".FindUser", ex.ToString(),
                Monitoring.EventCodes.ServerException, Nothing)
            Throw
        End Try

    End Function

    ''' <summary>Gets all users that have been active within the membership online time window</summary>
    ''' <returns>List of UserInfo objects</returns>
    Public Overrides Function GetUsersOnline() As IEnumerable(Of IUserInfo)
        Dim activeUsers As New List(Of Objects.UserInfo)
        Try

            ' Online status is read directly from Membership items. Any other membership
            ' application logs a warning and returns an empty list, not an exception.
            If Membership.Provider.ApplicationName <> "WFFramework" = True Then
                Monitoring.Events.Raise(Monitoring.EventTypes.WarningEvent, Me.GetType.FullName & ".GetUsersOnline", "This method only works with WFMembershipProvider", Monitoring.EventCodes.ServerException, Nothing)
                Return activeUsers
            End If

            Dim timeWindow As Integer = Membership.UserIsOnlineTimeWindow
            ' The window is floored at 1 minute. For example, a 20-minute window checked at 10:30
            ' selects activity after 10:10.
            If timeWindow < 1 Then timeWindow = 1
            Dim timeSpan = New TimeSpan(0, timeWindow, 0)
            Dim testDate = Date.Now.Subtract(timeSpan)
            Dim members = DataMapper.DBContext.ListItems(Of Objects.Membership)(Nothing, Filter.CreateFilter(Expressions.CreateFilter("LastActivityDate", Interfaces.IListFilter.CompareType.GreatorThan, testDate, True)), Nothing, 0, 0, Nothing, True, Library.CacheManagement.CacheType.Both)

            For Each mem As Objects.Membership In members
                ' One cached GetItem per active member.
                activeUsers.Add(DataMapper.DBContext.GetItem(Of Objects.UserInfo)(mem.UserId, Nothing, Nothing, Library.CacheManagement.CacheType.Both))
            Next
        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.ErrorEvent, Me.GetType.FullName & ".GetUsersOnline", ex.ToString(),
                Monitoring.EventCodes.ServerException, Nothing)
            Throw
        End Try
        Return activeUsers

    End Function

End Class
