' Manages User records directly through DBContext with the Enduring cache type, rather than
' through a configured provider. Single-record changes are logged through SecurityTools. The paths
' that can add approved users (AddUser, UpdateUser of an approved user, BulkInsert) go through
' UserLicense first. DisableInactiveUsers builds an inactivity filter, lists the matches with
' ListUsers and writes the changes back with BulkUpdate.
Imports DrataVia.Monitoring
Imports DrataVia.DataMapper
Imports DrataVia.DataMapper.DMPAttributes.Interfaces
Imports DrataVia.Library.CacheManagement
Imports DrataVia.Library
Imports DrataVia.Objects
Imports User = DrataVia.Objects.User

Public Module UserManager

    Public Function GetUser(ByVal Username As String, Optional ByVal FailNotFound As Boolean = False) As User
        Dim userInfo As User

        ' A numeric string loads by Id; otherwise exactly one name lookup is made, by WinLogon
        ' under Windows authentication or by Login otherwise, with no fallback between the two.
        If Validation.IsInt32(Username) Then
            userInfo = DBContext.GetItem(Of User)(Integer.Parse(Username), , , CacheType.Enduring)
        Else
            If Settings.IsWindowsAuthentication Then
                userInfo = FindUser("WinLogon", Library.User.GetWinLogonString(Username))
            Else
                userInfo = FindUser("Login", Username)
            End If
        End If

        If FailNotFound Then
            If userInfo Is Nothing OrElse userInfo.Id = 0 Then
                Throw New CustomException(String.Format("User information could not be retrieved for {0}", Username), "User.GetUser")
            End If
        End If

        Return userInfo
    End Function

    Public Function FindUser(PropertyName As String, PropertyValue As String) As User
        Return DBContext.FindItem(Of User)(PropertyName, PropertyValue, , , CacheType.Enduring)
    End Function

    Public Function AddUser(ByVal UserInfo As User) As Integer
        UserLicense.CheckAddUser()

        DBContext.AddItem(Of User)(UserInfo)

        SecurityTools.RaiseSecurityEvent("UserManager.AddUser", String.Format("{0}-{1}[{2}]", UserInfo.Id, UserInfo.FullName, UserInfo.Email))

        ' Returns UserInfo.Id as it reads after AddItem.
        Return UserInfo.Id
    End Function

    Public Function UpdateUser(ByVal UserInfo As User) As Boolean
        ' The check runs before UpdateItem so that CheckActivateUser still reads the stored
        ' record: approving a user stored as unapproved must fit under the cap, while saving an
        ' already approved user does not.
        If UserInfo.IsApproved Then
            UserLicense.CheckActivateUser(UserInfo.Id)
        End If

        DBContext.UpdateItem(Of User)(UserInfo)

        SecurityTools.RaiseSecurityEvent("UserManager.UpdateUser", String.Format("{0}-{1}[{2}]", UserInfo.Id, UserInfo.FullName, UserInfo.Email))

        ' Always True; failures surface as exceptions.
        Return True
    End Function

    Public Function DeleteUser(ByVal UserId As Integer, Optional ByVal FailNotFound As Boolean = False) As Boolean
        Dim userInfo As User = GetUser(UserId.ToString)

        ' Without FailNotFound a missing user is not an error: DeleteItem still runs, and the
        ' event is raised only when a record was loaded.
        If userInfo Is Nothing OrElse userInfo.Id = 0 Then
            If FailNotFound Then
                Throw New CustomException(String.Format("User information could not be retrieved for Id {0}", UserId), "User.DeleteUser")
            End If
        End If

        DBContext.DeleteItem(Of User)(UserId.ToString, String.Empty, FailNotFound)
        If userInfo IsNot Nothing Then
            SecurityTools.RaiseSecurityEvent("UserManager.DeleteUser", String.Format("{0}-{1}[{2}]", userInfo.Id, userInfo.FullName, userInfo.Email))
        End If

        Return True
    End Function

    Public Function ListUsers(Optional SortFields As List(Of ISortCriteria) = Nothing,
                              Optional ByVal ListFilter As DMPAttributes.FilterItem = Nothing,
                              Optional ByVal MaximumRows As Integer = 0,
                              Optional ByVal StartRowIndex As Integer = 0) As IEnumerable(Of User)

        Return DBContext.ListItems(Of User)(SortFields, ListFilter, Nothing, MaximumRows, StartRowIndex, Nothing, True, CacheType.Enduring)
    End Function

    Public Function CountUsers(Optional ByVal ListFilter As DMPAttributes.FilterItem = Nothing) As Integer

        Return DBContext.CountItems(Of User)(ListFilter, True)
    End Function

	Public Sub BulkInsert(UserList As IEnumerable(Of User))
		' The whole list is checked against the cap before anything is inserted, and Count
		' enumerates the sequence; BulkUpdate and BulkDelete run no license check and raise no
		' event.
		UserLicense.CheckUserBulk(UserList.Count)
		DBContext.BulkInsert(UserList)
	End Sub
    Public Sub BulkUpdate(UserList As IEnumerable(Of User))
        DBContext.BulkUpdate(UserList)
    End Sub
    Public Sub BulkDelete(UserList As IEnumerable(Of User))
        DBContext.BulkDelete(UserList)
    End Sub

    Public Sub DisableInactiveUsers(Optional daysCount As Integer = 0)
        ' A value of 0 means use the WF.Users.DisableAfterDays setting; any result below 1,
        ' including a negative argument, stops the job. For example, 30 days gives a cutoff of now
        ' minus 30 days.
        If daysCount = 0 Then daysCount = Settings.GetSetting(Of Integer)("WF.Users.DisableAfterDays", 0)

        If daysCount < 1 Then Return

        Dim cutoffDate As Date = Now.AddDays(-1 * daysCount)

        ' Selects users whose LastActivityDate is before the cutoff, or who never logged in
        ' (LastLoginDate is null) and whose CreateDate is before the cutoff.
        Dim lastActivityFilter As DMPAttributes.FilterItem = Filter.CreateFilter(Expressions.CreateFilter("LastActivityDate", IListFilter.CompareType.LessThen, cutoffDate))
        Dim inactiveFilter As DMPAttributes.FilterItem = Filter.CreateFilter(Expressions.CreateFilter("LastLoginDate", IListFilter.CompareType.IsNull, Nothing))
        inactiveFilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("CreateDate", IListFilter.CompareType.LessThen, cutoffDate)))
        lastActivityFilter.OrFilter.Add(inactiveFilter)

        ' Returns early when there is nothing to update.
        Dim inactiveUsers = UserManager.ListUsers(,lastActivityFilter)
        If inactiveUsers Is Nothing Then Return
        If Not inactiveUsers.Any Then Return

        'disable and lock out these users
        For Each inactiveUser In inactiveUsers
            ' Both flags are set so each match is disabled and locked out; writing through
            ' BulkUpdate skips UpdateUser's license check and event.
            inactiveUser.IsApproved = False
            inactiveUser.IsLockedout = True
        Next

        UserManager.BulkUpdate(inactiveUsers)

    End Sub

End Module
