Imports DrataVia.Objects.Interfaces
Imports DrataVia.Providers
Imports DrataVia.DataMapper
''' <summary>
''' Every read and write goes through DBContext with both cache levels. Any failure is logged as a
''' server exception and then rethrown, so callers still get the original exception.
''' </summary>
Public Class WFUserBaseProvider
    Inherits UserBaseProvider
    ''' <summary>
    ''' Creates a new UserBase information object
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function GetUserObject() As DrataVia.Objects.Interfaces.IUserBase
        Return New DrataVia.Objects.UserBase()
    End Function


    ''' <summary>
    ''' Returns a list of UserBases
    ''' </summary>
    ''' <param name="ListFilter"></param>
    ''' <param name="MaximumRows"></param>
    ''' <param name="StartRowIndex"></param>
    ''' <param name="PreloadProperties">List of properties to preload</param>
    ''' <param name="SortFields"></param>
    ''' <remarks></remarks>
    Public Overrides Function ListUsers(SortFields As List(Of DataMapper.DMPAttributes.Interfaces.ISortCriteria), ListFilter As DrataVia.DataMapper.DMPAttributes.FilterItem, MaximumRows As Integer, StartRowIndex As Integer, PreloadProperties As List(Of String)) As IEnumerable(Of DrataVia.Objects.Interfaces.IUserBase)
        Try
            ' Sorting, filtering and paging are all applied by DBContext in the query, so
            ' MaximumRows and StartRowIndex limit the rows actually fetched.
            Return DBContext.ListItems(Of DrataVia.Objects.UserBase)(SortFields, ListFilter, String.Empty, MaximumRows, StartRowIndex, PreloadProperties, True, Library.CacheManagement.CacheType.Both)
        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.ErrorEvent, Me.GetType.FullName & ".ListUsers", ex.ToString(), Monitoring.EventCodes.ServerException, Nothing)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Gets a user information object given an ID and optional preload values
    ''' </summary>
    ''' <param name="Id"></param>
    ''' <param name="PreloadProperties"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function GetUser(Id As Integer, PreloadProperties As List(Of String)) As DrataVia.Objects.Interfaces.IUserBase
        Try
            Return DataMapper.DBContext.GetItem(Of DrataVia.Objects.UserBase)(Id, String.Empty, PreloadProperties, Library.CacheManagement.CacheType.Both)
        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.ErrorEvent, Me.GetType.FullName & ".GetUser", ex.ToString(), Monitoring.EventCodes.ServerException, Nothing)
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Finds the user information object matching the specified property/value pair.  Optionally preload a group of properties
    ''' </summary>
    ''' <param name="PropertyName">Property to search</param>
    ''' <param name="PropertyValue">Value to search for</param>
    ''' <param name="PreloadProperties">List of properties to preload</param>
    ''' <returns>UserBase object</returns>
    ''' <remarks></remarks>
    Public Overrides Function FindUser(PropertyName As String, PropertyValue As String, PreloadProperties As List(Of String)) As DrataVia.Objects.Interfaces.IUserBase
        ' Only "login" and "winlogon", compared case-insensitively, have their value normalised
        ' with ParseNumericLogin, so a search matches the stored form. Other property values are
        ' searched exactly as given. A null PropertyName throws here and is logged and rethrown.
        Try
            'To retain Backward compatibility, parse only if passing login or winlogon.
            If PropertyName.ToLower() = "login" OrElse PropertyName.ToLower() = "winlogon" Then PropertyValue = Library.User.ParseNumericLogin(PropertyValue)
            Return DBContext.FindItem(Of DrataVia.Objects.UserBase)(PropertyName, PropertyValue, Nothing, PreloadProperties, Library.CacheManagement.CacheType.Both)
        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.ErrorEvent, Me.GetType.FullName & ".FindUser", ex.ToString(), Monitoring.EventCodes.ServerException, Nothing)
            Throw
        End Try

    End Function


    ''' <summary>
    ''' Updates the UserBase information object
    ''' </summary>
    ''' <param name="UserInfo"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function UpdateUser(UserInfo As IUserBase) As Boolean
        Try
            DBContext.UpdateItem(UserInfo, Nothing)
            ' Cached copies are cleared only after UpdateItem succeeds. If the update throws, the
            ' old cached copies remain.
            UserCache.ClearUserCache(UserInfo.Id, UserInfo.Login, UserInfo.WinLogon)
        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.ErrorEvent, Me.GetType().FullName & ".UpdateUser", ex.ToString(),
                Monitoring.EventCodes.ServerException, Nothing)
            Throw
        End Try
        ' Failure is reported only by exception, so this method never returns False.
        Return True
    End Function


    ''' <summary>
    ''' Adds the UserBase information object
    ''' </summary>
    ''' <param name="UserInfo"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function AddUser(UserInfo As IUserBase) As Integer
        Try

            ' This path does no licence check and no login normalisation. The Id returned is
            ' whatever the object holds once AddItem completes.
            DBContext.AddItem(UserInfo, Nothing)
            Return UserInfo.Id

        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.ErrorEvent, Me.GetType().FullName & ".AddUser", ex.ToString(),
                Monitoring.EventCodes.ServerException, Nothing)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Deletes the UserBase information object
    ''' </summary>
    ''' <param name="UserId"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function DeleteUser(UserId As Integer) As Boolean
        Try
            ' The user is loaded first so its Login and WinLogon keys are known for clearing the
            ' cache. If no user is found, no cache is cleared, but the delete still runs and True
            ' is returned.
            Dim UserInfo As IUserBase = Me.GetUser(UserId, Nothing)
            If UserInfo IsNot Nothing Then
                UserCache.ClearUserCache(UserInfo.Id, UserInfo.Login, UserInfo.WinLogon)
            End If
            DataMapper.DBContext.DeleteItem(Of Objects.UserBase)(UserId.ToString(), String.Empty, False)
            Return True
        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.ErrorEvent, Me.GetType().FullName & ".DeleteUser", ex.ToString(),
                Monitoring.EventCodes.ServerException, Nothing)
            Throw
        End Try
    End Function

End Class
