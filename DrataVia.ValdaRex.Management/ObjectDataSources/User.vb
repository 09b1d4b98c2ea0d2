' Supplies paged, sorted user lists and counts for a data-bound grid, filtered by portal, name,
' role, role group and status. GetFilter builds the shared filter and returns Nothing when a role
' or group filter matches no users; GetItems turns that into an empty list and CountItems into
' zero. UserStatus picks the backend: "ALL" goes to UserInfoManager, while "ACTIVE" and "INACTIVE"
' go to UserManager with status conditions added by GetFilter. Any other value yields no rows and
' a count of zero. When logins are numeric, GetItems rewrites Login and WinLogon on the returned
' items.
Imports DrataVia.DataMapper.DMPAttributes.Interfaces
Imports DrataVia.DataMapper.Filter
Imports DrataVia.DataMapper.Sort
Imports DrataVia.AccessManagement
Imports DrataVia.DataMapper
Imports DrataVia.DataMapper.Expressions
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.Library
Imports WFLibrary = DrataVia.Library
Imports DrataVia.Objects.Interfaces
Imports DrataVia.AccessManagement.AdvancedManagement

Namespace ObjectDataSources

    Public Class User
        
        Public Function GetItems(ByVal Column As String, ByVal MaximumRows As Integer, ByVal StartRowIndex As Integer, PortalId As Integer, Username As String, UserRole As Integer, UserRoleGroup As Integer, UserStatus As String) As IEnumerable(Of IUserInfo)

            ' The filter is built before the sort, so an empty role or group match returns at once
            ' without a query.
            Dim f As FilterItem = GetFilter(PortalId, Username, UserRole, UserRoleGroup, UserStatus)
            If f Is Nothing Then Return New List(Of IUserInfo)

            Dim SortColumn As String
            Dim Ascending As Boolean = True
            If Column.LastIndexOf(".") <> -1 Then
                Column = Column.Substring(Column.LastIndexOf(".") + 1)
            End If
            If Column.LastIndexOf(" ") <> -1 Then
                Dim parts() As String = Column.Split(" "c)
                SortColumn = parts(0)
                If parts(1) = "DESC" Then
                    Ascending = False
                End If
            Else
                SortColumn = Column
            End If
            ' A blank or whitespace sort column falls back to FullName. Otherwise FullName is
            ' added as the ascending tie-breaker.
            If String.IsNullOrWhiteSpace(SortColumn) Then
                SortColumn = "FullName"
            End If
            Dim sorts As List(Of ISortCriteria) = Sort.CreateSortList(SortColumn, Ascending)
            If SortColumn <> "FullName" Then
                sorts.Add(Sort.CreateSortCriteria("FullName", True))
            End If

            Dim tempDataSource As IEnumerable(Of IUserInfo) = Nothing
            ' Any status other than these three leaves the result Nothing, which becomes an empty
            ' list below.
            If UserStatus = "ALL" Then
                tempDataSource = UserInfoManager.ListUsers(sorts, f, MaximumRows, StartRowIndex, Nothing, False)
            ElseIf UserStatus = "ACTIVE" Then
                tempDataSource = UserManager.ListUsers(sorts, f, MaximumRows, StartRowIndex)
            ElseIf UserStatus = "INACTIVE" Then
                tempDataSource = UserManager.ListUsers(sorts, f, MaximumRows, StartRowIndex)
            End If
            If tempDataSource Is Nothing Then
                tempDataSource = New List(Of IUserInfo)
            End If
            ' Each returned item's Login and WinLogon are overwritten in place with the result of
            ' ReplaceNumericLogin. Items are reached by index.
            If WFLibrary.User.IsNumericLogin = True AndAlso tempDataSource.Any() Then
                For i As Integer = 0 To tempDataSource.Count - 1
                    tempDataSource(i).Login = WFLibrary.User.ReplaceNumericLogin(tempDataSource(i).Login)
                    tempDataSource(i).WinLogon = WFLibrary.User.ReplaceNumericLogin(tempDataSource(i).WinLogon)
                Next
            End If

            Return tempDataSource

        End Function

        ''' <summary>
        ''' Must choose the same backend for each UserStatus as GetItems so the pager total matches
        ''' the listed rows.
        ''' </summary>
        Public Function CountItems(PortalId As Integer, UserName As String, UserRole As Integer, UserRoleGroup As Integer, UserStatus As String) As Integer
            Dim f As FilterItem = GetFilter(PortalId, UserName, UserRole, UserRoleGroup, UserStatus)
            If f Is Nothing Then Return 0

            If UserStatus = "ALL" Then
                Return UserInfoManager.CountUsers(f, False)
            ElseIf UserStatus = "ACTIVE" Then
                Return UserManager.CountUsers(f)
            ElseIf UserStatus = "INACTIVE" Then
                Return UserManager.CountUsers(f)
            End If

            Return 0
        End Function

        ''' <summary>
        ''' Role and group members are merged into one id list. For example, role users {3, 5, 5}
        ''' and group users {5, 7} give {3, 5, 7}, and id 0 is dropped from both.
        ''' </summary>
        Private Function GetFilter(PortalId As Integer, UserName As String, UserRole As Integer, UserRoleGroup As Integer, UserStatus As String) As FilterItem

            Dim f As FilterItem

            Dim roleUsers As New ArrayList
            If UserRole <> 0 Then
                Dim props As List(Of String) = New List(Of String)
                ' The property path Users(0).Id is passed along with the role id. Afterwards only
                ' each user's Id is read.
                props.Add("Users(0).Id")
                Dim role As Objects.Interfaces.IRole = RoleManager.RoleManagement.GetRole(UserRole, props)
                Dim users = role.Users.Where(Function(u) u.Id <> 0).Select(Function(u) u.Id).Distinct().ToArray()
                roleUsers.AddRange(users)
            End If

            If UserRoleGroup <> 0 Then
                Dim props As List(Of String) = New List(Of String)
                props.Add("Users(0).Id")
                Dim roleGroup As Objects.Interfaces.IRoleGroup = RoleManager.RoleGroupManagement.GetRoleGroup(UserRoleGroup, props)
                ' Skips ids already taken from the role so the merged list holds no duplicates.
                Dim users = roleGroup.Users.Where(Function(u) Not roleUsers.Contains(u.Id) AndAlso u.Id <> 0).Select(Function(u) u.Id).Distinct().ToArray()
                roleUsers.AddRange(users)
            End If

            f = Filter.CreateFilter(Expressions.CreateFilter("Id", IListFilter.CompareType.NotEqual, 0))
            If Not String.IsNullOrWhiteSpace(UserName) Then
                f.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("FullName", IListFilter.CompareType.Like, $"%{UserName.Trim()}%")))
            End If
            ' The owner condition applies only when the EncapsulateOwner setting is on and a
            ' nonzero PortalId is given.
            If WFLibrary.Settings.EncapsulateOwner = True And PortalId <> 0 Then
                f.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("Owner", IListFilter.CompareType.Equal, PortalId)))
            End If

            ' Role and group filters combine as a union, so a user in either the role or the group
            ' passes.
            If UserRoleGroup <> 0 Or UserRole <> 0 Then
                If roleUsers.Count = 0 Then
                    ' User wanted to filter specific type of user but none are found
                    Return Nothing
                Else
                    f.AndFilter.Add(Filter.CreateFilter(Expressions.CreateInFilter("Id", roleUsers, False)))
                End If
            End If

            If UserStatus = "ACTIVE" Then
                f.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("IsApproved", IListFilter.CompareType.Equal, True)))
                f.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("IsLockedout", IListFilter.CompareType.Equal, False)))
            ElseIf UserStatus = "INACTIVE" Then
                ' Inactive means not approved or locked out. The two are grouped under one And
                ' branch so the Or stays bound to the other conditions.
                Dim filterBool As FilterItem = Filter.CreateFilter(Expressions.CreateFilter("IsApproved", IListFilter.CompareType.Equal, False))
                filterBool.OrFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("IsLockedout", IListFilter.CompareType.Equal, True)))
                f.AndFilter.Add(filterBool)
            End If

            Return f
        End Function

    End Class

End Namespace
