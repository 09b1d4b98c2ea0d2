' Implements the ASP.NET RoleProvider contract on top of the RoleManagement and UserBaseManager
' services. Roles can be addressed by numeric ID or by name through the private GetRole helper,
' which turns requested children into attribute paths so users and role groups come back with the
' role. Most public operations log failures through Events.Raise and rethrow them as a
' ProviderException carrying a localized generic message. GetAllRoles and GetRolesForUser report
' role IDs rather than names, and user lists hold Windows logons or application logins depending
' on Settings.IsWindowsAuthentication. IsUserInRole answers from an application-level cache keyed
' on user and role.
Imports System.Web.Security
Imports System.Configuration.Provider
Imports DrataVia.Globalization
Imports DrataVia.Monitoring
Imports DrataVia.AccessManagement
Imports DrataVia.AccessManagement.AdvancedManagement
Imports DrataVia.AccessManagement.RoleManager
Imports DrataVia.Library
Imports DrataVia.Objects
Imports DrataVia.Objects.Interfaces

Public Class WFRoleProvider
    Inherits RoleProvider

    Private _ProviderName As String = "WFProfileProvider"
    ''' <summary>
    ''' Supplies the localized "errormessage" text that the catch blocks rethrow, so callers do not
    ''' see internal exception details.
    ''' </summary>
    Dim ProviderMessages As New LocalGlossary

    ''' <summary>
    ''' Load Role, primary getter for roles. Allows to retrieve child objects. Handles reques by ID or by Name
    ''' </summary>
    ''' <param name="RoleAlias">the role ID or Name to request</param>
    ''' <param name="LoadUsers">Load children users list</param>
    ''' <param name="LoadRoleGroups">Load children role groups list</param>
    ''' <param name="LoadRoleGroupUsers">Load children role groups user list</param>
    ''' <returns>The loaded role</returns>
    ''' <remarks></remarks>
    Private Function GetRole(RoleAlias As String, Optional LoadUsers As Boolean = False, Optional LoadRoleGroups As Boolean = False, Optional LoadRoleGroupUsers As Boolean = False) As IRole
        Dim oRole As IRole
        ' Each requested child list becomes an attribute path. For example, LoadUsers with
        ' LoadRoleGroupUsers gives "Users(0).Email", "RoleGroups(0).Name" and
        ' "RoleGroups(0).Users(0).Email"; with no flags the list stays Nothing.
        Dim ChildAttributes As List(Of String) = Nothing
        If LoadUsers OrElse LoadRoleGroups OrElse LoadRoleGroupUsers Then
            ChildAttributes = New List(Of String)
            If LoadUsers Then
                ChildAttributes.Add("Users(0).Email")
            End If
            If LoadRoleGroups OrElse LoadRoleGroupUsers Then
                ChildAttributes.Add("RoleGroups(0).Name")
            End If
            If LoadRoleGroupUsers Then
                ChildAttributes.Add("RoleGroups(0).Users(0).Email")
            End If
        End If
        ' A purely numeric alias is looked up as an ID here, never as a name.
        If IsNumeric(RoleAlias) Then
            oRole = RoleManagement.GetRole(Int32.Parse(RoleAlias), ChildAttributes)
        Else
            oRole = RoleManagement.GetRolebyName(RoleAlias, ChildAttributes)
        End If
        Return oRole
    End Function

    Public Overrides Sub AddUsersToRoles(ByVal usernames() As String, ByVal roleNames() As String)
        Try
            Dim oUser As IUserBase
            Dim userIds As New List(Of Int32)
            For i As Integer = 0 To usernames.Length - 1
                oUser = UserBaseManager.GetUser(usernames(i), Nothing, False)
                If oUser IsNot Nothing AndAlso oUser.Id <> 0 Then
                    userIds.Add(oUser.Id)
                End If
            Next
            ' User names that do not resolve are skipped silently. If none resolve, the method
            ' returns without touching any role.
            If userIds.Count = 0 Then Exit Sub
            Dim rol As IRole
            For i As Integer = 0 To roleNames.Length - 1
                rol = GetRole(roleNames(i))
                ' A missing role stops the loop, so roles earlier in the array have already
                ' received the users when the error surfaces.
                If rol Is Nothing OrElse rol.Id = 0 Then
                    Throw New Exception(String.Format("Role not found : {0}", roleNames(i)))
                End If
                RoleManagement.AppendUsersToRole(rol.Id, userIds)
            Next
        Catch ex As Exception
            Events.Raise(EventTypes.Error, "WFRoleProvider", ex.ToString, EventCodes.ErrorEventLog, Nothing)
            ' The original exception is only logged; the caller receives a ProviderException with
            ' the localized generic text.
            Throw New ProviderException(ProviderMessages.GetText("errormessage", Nothing))
        End Try
    End Sub

    'we dont use application names. we do it based on roles
    Public Overrides Property ApplicationName() As String
        Get
            ' The setter discards assignments, so this fixed name is the value every caller reads.
            Return "WFFramework"
        End Get
        Set(ByVal value As String)

        End Set
    End Property

    Public Overrides Sub CreateRole(ByVal roleName As String)
        Try
            ' Names containing a comma or semicolon are rejected before any lookup.
            If roleName.IndexOf(",") >= 0 OrElse roleName.IndexOf(";") >= 0 Then
                Throw New Exception("Rolename must not have , or ; ")
            End If
            Dim ItemRole As DrataVia.Objects.Interfaces.IRole = GetRole(roleName)
            ' A role found with a nonzero ID means the name is taken. Otherwise the object
            ' returned by the lookup is filled in and passed to AddRole as the new role.
            If ItemRole IsNot Nothing AndAlso ItemRole.Id <> 0 Then
                Throw New Exception(String.Format("Role {0} already exists. Cannot Create.", roleName))
            End If
            ItemRole.Enabled = True
            ItemRole.Name = roleName
            ItemRole.Owner = -1 'update token will assign real user ID
            ItemRole.SystemRole = False
            ItemRole.WinRole = False
            RoleManagement.AddRole(ItemRole)
        Catch ex As Exception
            Events.Raise(EventTypes.Error, "WFRoleProvider", ex.ToString, EventCodes.ErrorEventLog, Nothing)
            Throw New ProviderException(ProviderMessages.GetText("errormessage", Nothing))
        End Try
    End Sub

    Public Overrides Function DeleteRole(ByVal roleName As String, ByVal throwOnPopulatedRole As Boolean) As Boolean
        Dim ReturnValue As Boolean
        Try
            ' Without throwOnPopulatedRole the role is deleted directly: by ID when numeric,
            ' otherwise after resolving the name. An unknown name returns False rather than
            ' throwing.
            If Not throwOnPopulatedRole Then
                If IsNumeric(roleName) Then
                    ReturnValue = RoleManagement.DeleteRole(Int32.Parse(roleName))
                Else
                    Dim oRole As IRole = RoleManagement.GetRolebyName(roleName)
                    If oRole Is Nothing OrElse oRole.Id = 0 Then
                        ReturnValue = False
                    Else
                        ReturnValue = RoleManagement.DeleteRole(oRole.Id)
                    End If
                End If
            Else
                ' With the flag set, the role is loaded with its users and role groups so
                ' attachments can be checked. Either kind of attachment raises, and the catch
                ' turns that into a ProviderException.
                Dim FullRole As IRole = GetRole(roleName, True, True, False)
                If FullRole.Users.Count > 0 Then
                    Throw New Exception("Role has users attached.")
                ElseIf FullRole.RoleGroups.Count > 0 Then
                    Throw New Exception("Role is attached to RoleGroup.")
                Else
                    ReturnValue = RoleManagement.DeleteRole(FullRole.Id)
                End If
            End If
        Catch ex As Exception
            Events.Raise(EventTypes.Error, "WFRoleProvider", ex.ToString, EventCodes.ErrorEventLog, Nothing)
            Throw New ProviderException(ProviderMessages.GetText("errormessage", Nothing))
        End Try
        Return ReturnValue
    End Function

    Public Overrides Function FindUsersInRole(ByVal roleName As String, ByVal usernameToMatch As String) As String()
        Try
            Events.Raise(EventTypes.Notice, "Role", "FindUsersInRole Start", EventCodes.SystemEventLog, Nothing)
            ' Only the direct users are loaded, so users reached through role groups are not
            ' searched.
            Dim rol As IRole = GetRole(roleName, True)
            If rol Is Nothing OrElse rol.Id = 0 Then
                Throw New Exception(String.Format("The role {0} does not exist.", roleName))
            End If
            Dim salida As New List(Of String)
            For Each u As IUserBase In rol.Users
                'This provider does not support wildcards.
                If u.Login.IndexOf(usernameToMatch) <> -1 OrElse u.WinLogon.IndexOf(usernameToMatch) <> -1 Then
                    ' Matching is a case-sensitive substring test against both the login and the
                    ' Windows logon, so "ann" matches "joann". The value returned is whichever of
                    ' the two the current authentication mode uses.
                    If Settings.IsWindowsAuthentication Then
                        salida.Add(u.WinLogon)
                    Else
                        salida.Add(u.Login)
                    End If
                End If
            Next
            Events.Raise(EventTypes.Notice, "Role", "FindUsersInRole End", EventCodes.SystemEventLog, Nothing)
            Return salida.ToArray
        Catch ex As Exception
            Events.Raise(EventTypes.Error, "WFRoleProvider", ex.ToString, EventCodes.ErrorEventLog, Nothing)
            Throw New ProviderException(ProviderMessages.GetText("errormessage", Nothing))
        End Try
    End Function

    Public Overrides Function GetAllRoles() As String()
        Try
            Events.Raise(EventTypes.Notice, "Role", "GetAllRoles Start", EventCodes.SystemEventLog, Nothing)
            Dim salida As New List(Of String)
            ' ListRoles is called with Nothing and zero for all its arguments. Each role is then
            ' reported by its numeric ID as text, not by its name.
            Dim allRoles As IEnumerable(Of IRole) = RoleManagement.ListRoles(Nothing, Nothing, 0, 0, Nothing)
            For i As Integer = 0 To allRoles.Count - 1
                salida.Add(allRoles(i).Id.ToString)
            Next
            Events.Raise(EventTypes.Notice, "Role", "GetAllRoles End", EventCodes.SystemEventLog, Nothing)
            Return salida.ToArray
        Catch ex As Exception
            Events.Raise(EventTypes.Error, "WFRoleProvider", ex.ToString, EventCodes.ErrorEventLog, Nothing)
            Throw New ProviderException(ProviderMessages.GetText("errormessage", Nothing))
        End Try
    End Function

    Public Overrides Function GetRolesForUser(ByVal username As String) As String()
        Try
            Events.Raise(EventTypes.Notice, "Role", "GetRolesForUser Start", EventCodes.SystemEventLog, Nothing)
            Dim userRoles As IEnumerable(Of IRole)
            Dim UserAlias As String = username
            '-- adds to the roleslist eventual "parent" security principal
            userRoles = RoleManagement.ListUserRoles(UserAlias, True)

            ' Role IDs are returned as strings, matching GetAllRoles; IsUserInRole accepts either
            ' an ID or a name.
            Dim tempString As New List(Of String)
            For i As Integer = 0 To userRoles.Count - 1
                tempString.Add(userRoles(i).Id.ToString)
            Next
            ' A user that UserBaseManager finds also gets the WFAuthenticatedUsers level, and one
            ' it does not find gets WFGuest, each added only if not already listed. For example,
            ' an unknown name for which ListUserRoles returns nothing yields just the WFGuest
            ' value.
            Dim UserAccount As IUserBase = UserBaseManager.GetUser(username, Nothing, False)
            If UserAccount IsNot Nothing Then
                If Not tempString.Contains(CInt(AccessLevels.WFAuthenticatedUsers).ToString) Then
                    tempString.Add(CInt(AccessLevels.WFAuthenticatedUsers).ToString)
                End If
            Else
                If UserAccount Is Nothing Then
                    If Not tempString.Contains(CInt(AccessLevels.WFGuest).ToString) Then
                        tempString.Add(CInt(AccessLevels.WFGuest).ToString)
                    End If
                End If
            End If

            Events.Raise(EventTypes.Notice, "Role", "GetRolesForUser End", EventCodes.SystemEventLog, Nothing)

            Return tempString.ToArray
        Catch ex As Exception
            Events.Raise(EventTypes.Error, "WFRoleProvider", ex.ToString, EventCodes.ErrorEventLog, Nothing)
            Throw New ProviderException(ProviderMessages.GetText("errormessage", Nothing))
        End Try
    End Function

    Public Overrides Function GetUsersInRole(ByVal roleName As String) As String()
        Try
            Events.Raise(EventTypes.Notice, "Role", "GetUsersInRole Start", EventCodes.SystemEventLog, Nothing)
            ' Loads direct users, role groups and the role groups' users in one request. An
            ' unknown role returns an empty array instead of throwing.
            Dim oRole As IRole = GetRole(roleName, True, True, True)
            Dim users As New List(Of String)
            If oRole IsNot Nothing AndAlso oRole.Id <> 0 Then
                ' The nested Try blocks log and carry on. A failure inside one role group keeps
                ' the users already collected and moves to the next group, and a failure in the
                ' outer loops returns the partial list.
                Try
                    'direct users
                    For Each u As IUserBase In oRole.Users
                        Dim loginName As String = String.Empty
                        ' Only the identity for the current authentication mode is used, and users
                        ' lacking it are skipped. Names are trimmed and de-duplicated
                        ' case-sensitively, so a user who is both direct and in a role group
                        ' appears once.
                        If Settings.IsWindowsAuthentication AndAlso Not String.IsNullOrWhiteSpace(u.WinLogon) Then
                            loginName = u.WinLogon.Trim
                        ElseIf Not Settings.IsWindowsAuthentication AndAlso Not String.IsNullOrWhiteSpace(u.Login) Then
                            loginName = u.Login.Trim
                        End If
                        If Not String.IsNullOrWhiteSpace(loginName) AndAlso Not users.Contains(loginName) Then
                            users.Add(loginName)
                        End If
                    Next
                    'users of rolegroup
                    For Each rg As IRoleGroup In oRole.RoleGroups
                        Try
                            For Each u As IUserBase In rg.Users
                                Dim loginName As String = String.Empty
                                ' Role group users follow the same identity choice and
                                ' de-duplication as direct users, sharing the same list.
                                If Settings.IsWindowsAuthentication AndAlso Not String.IsNullOrWhiteSpace(u.WinLogon) Then
                                    loginName = u.WinLogon.Trim
                                ElseIf Not Settings.IsWindowsAuthentication AndAlso Not String.IsNullOrWhiteSpace(u.Login) Then
                                    loginName = u.Login.Trim
                                End If
                                If Not String.IsNullOrWhiteSpace(loginName) AndAlso Not users.Contains(loginName) Then
                                    users.Add(loginName)
                                End If
                            Next
                        Catch ex As Exception
                            Events.Raise(EventTypes.Error, "WFRoleProvider.RoleGroupUsers", ex.ToString, EventCodes.ErrorEventLog, Nothing)
                        End Try
                    Next
                Catch ex As Exception
                    Events.Raise(EventTypes.Error, "WFRoleProvider.Users", ex.ToString, EventCodes.ErrorEventLog, Nothing)
                End Try
                Events.Raise(EventTypes.Notice, "Role", "GetUsersInRole End", EventCodes.SystemEventLog, Nothing)
            End If
            Return users.ToArray
        Catch ex As Exception
            Events.Raise(EventTypes.Error, "WFRoleProvider", ex.ToString, EventCodes.ErrorEventLog, Nothing)
            Throw New ProviderException(ProviderMessages.GetText("errormessage", Nothing))
        End Try
    End Function

    Public Overrides Function IsUserInRole(ByVal username As String, ByVal roleName As String) As Boolean
        Try
            ' Blank arguments return False before anything is looked up or cached.
            If String.IsNullOrWhiteSpace(username) OrElse String.IsNullOrWhiteSpace(roleName) Then
                Return False
            End If
            Events.Raise(EventTypes.Notice, "Role", "IsUserInRole Start", EventCodes.SystemEventLog, Nothing)
            ' The key holds user and role exactly as given, so "Ann"/"Admins" and "ann"/"admins"
            ' are cached separately, although the role comparison below ignores case.
            Dim Cachestr As String = String.Format("WFISINROLE_{0}_{1}", username, roleName)
            If CacheManagement.GetFromCache(Cachestr) IsNot Nothing Then
                Return DirectCast(CacheManagement.GetFromCache(Cachestr), Boolean)
            End If
            Dim salida As Boolean = False
            Dim attribs As New List(Of String)
            ' Requests the user's direct role IDs and the roles reached through role groups in a
            ' single load.
            attribs.Add("Roles(0).Id")
            attribs.Add("RoleGroups(0).Roles(0).Id")
            Dim theUser As IUserBase = UserBaseManager.GetUser(username, attribs, False)
            If theUser IsNot Nothing AndAlso theUser.Id > 0 Then
                For i As Integer = 0 To theUser.Roles.Count - 1
                    ' A numeric roleName matches by ID, and any roleName also matches by
                    ' lowercased name. For example, "5" matches role ID 5 and also a role named
                    ' "5".
                    If (IsNumeric(roleName) AndAlso theUser.Roles(i).Id = CInt(roleName)) OrElse theUser.Roles(i).Name.ToLower = roleName.ToLower Then
                        salida = True
                        Exit For
                    End If
                Next
                If Not salida Then
                    ' Group roles are checked only when no direct role matched.
                    For i As Integer = 0 To theUser.RoleGroups.Count - 1
                        For j As Integer = 0 To theUser.RoleGroups(i).Roles.Count - 1
                            If (IsNumeric(roleName) AndAlso theUser.RoleGroups(i).Roles(j).Id = CInt(roleName)) OrElse theUser.RoleGroups(i).Roles(j).Name.ToLower = roleName.ToLower Then
                                salida = True
                                Exit For
                            End If
                        Next
                    Next
                End If
            End If
            ' True and false answers are both stored at application level. A later call with the
            ' same key returns the stored answer for as long as it stays in the cache, without
            ' reloading the user.
            CacheManagement.SaveToCache(Cachestr, salida, CacheManagement.CacheType.Application, Nothing)
            Return salida
        Catch ex As Exception
            ' The inputs are logged as separate events before the exception itself.
            If String.IsNullOrWhiteSpace(username) Then
                Events.Raise(EventTypes.Error, "WFRoleProvider", "Username is empty", EventCodes.ErrorEventLog, Nothing)
            Else
                Events.Raise(EventTypes.Error, "WFRoleProvider", String.Format("UserName :  {0}", username), EventCodes.ErrorEventLog, Nothing)
            End If
            If String.IsNullOrWhiteSpace(roleName) Then
                Events.Raise(EventTypes.Error, "WFRoleProvider", "RoleName is empty", EventCodes.ErrorEventLog, Nothing)
            Else
                Events.Raise(EventTypes.Error, "WFRoleProvider", String.Format("RoleName :  {0}", roleName), EventCodes.ErrorEventLog, Nothing)
            End If
            Events.Raise(EventTypes.Error, "WFRoleProvider", ex.ToString, EventCodes.ErrorEventLog, Nothing)
            Throw New ProviderException(ProviderMessages.GetText("errormessage", Nothing))
        Finally
            ' Finally logs the end notice on every path, including cache hits and the
            ' blank-argument return, which logged no start notice.
            Events.Raise(EventTypes.Notice, "Role", "IsUserInRole End", EventCodes.SystemEventLog, Nothing)
        End Try
    End Function

    Public Overrides Sub RemoveUsersFromRoles(ByVal usernames() As String, ByVal roleNames() As String)
        Try
            Dim oUser As IUserBase
            Dim userIds As New List(Of Int32)
            For i As Integer = 0 To usernames.Length - 1
                oUser = UserBaseManager.GetUser(usernames(i), Nothing, False)
                If oUser IsNot Nothing AndAlso oUser.Id <> 0 Then
                    userIds.Add(oUser.Id)
                End If
            Next
            Dim rol As IRole
            ' Roles that do not resolve are skipped here, and removal is requested even when no
            ' user names resolved.
            For i As Integer = 0 To roleNames.Length - 1
                rol = GetRole(roleNames(i))
                If rol IsNot Nothing AndAlso rol.Id <> 0 Then
                    RoleManagement.RemoveUsersFromRole(rol.Id, userIds)
                End If
            Next
        Catch ex As Exception
            Events.Raise(EventTypes.Error, "WFRoleProvider", ex.ToString, EventCodes.ErrorEventLog, Nothing)
            Throw New ProviderException(ProviderMessages.GetText("errormessage", Nothing))
        End Try
    End Sub

    Public Overrides Function RoleExists(ByVal roleName As String) As Boolean
        ' There is no Try here, so a lookup failure reaches the caller as the original exception
        ' rather than as a ProviderException.
        Dim theRole As DrataVia.Objects.Interfaces.IRole = GetRole(roleName)
        If theRole Is Nothing OrElse theRole.Id = 0 Then
            Return False
        Else
            Return True
        End If
    End Function

End Class
