Imports DrataVia.Providers

''' <summary>
'''     Security Module - Exposes a plugable access control provider for security related functions.
''' </summary>
Public Module Security
    ''' <summary>
    ''' Initialized when the module is first used. If GetProvider throws, the module's type
    ''' initializer fails, and every later call into Security raises TypeInitializationException
    ''' for the lifetime of the application domain. Unlike RoleManager, there is no later retry.
    ''' </summary>
    Private _provider As AccessControlProviderBase = AccessControlProviders.GetProvider()

    ''' <summary>Gets the role format to add to access list in order to grant all roles for a given user.</summary>
    ''' <returns>The role format.</returns>
    Public Function GetRoleFormat() As String
        Return _provider.RoleFormat
    End Function

    ''' <summary>Gets the role format to add to access list in order to grant all roles for a given role group.</summary>
    ''' <returns>The role group format.</returns>
    Public Function GetRoleGroupFormat() As String
        Return _provider.RoleGroupFormat
    End Function

    ''' <summary>Gets the user format to be used in the access list.</summary>
    ''' <returns>The user format.</returns>
    Public Function GetUserFormat() As String
        Return _provider.UserFormat
    End Function

    ''' <summary>Gets role to which the current user should be considered a member of.</summary>
    ''' <returns>The name of the role to consider current user a member of.</returns>
    Public Function GetCurrentDynamicRole() As String
        Return _provider.GetCurrentDynamicRole()
    End Function

    ''' <summary>
    '''     Sets roles which should be considered ?added to? for this request depending on the id of the currently logged in
    '''     user.
    ''' </summary>
    ''' <param name="accessList">
    '''     Access list containing {U:R:?Alpha-Numeric String?} tags as expanded by
    '''     SetDynamicRoles.
    ''' </param>
    Public Sub SetDynamicRoles(accessList As String)
        _provider.SetDynamicRoles(accessList)
    End Sub

    ''' <summary>
    '''     Determines whether the current user is a member of roles designated by a delimited list of roles.   
    ''' 
    '''     Comma is assumed to be the delimiter.
    ''' </summary>
    ''' <param name="roleList">Comma delimited list of roles.</param>
    ''' <returns>true if current user is a member of one or more of the roles in the role list.</returns>
    Public Function IsInRoles(roleList As String) As Boolean
        Return _provider.IsInRoles(roleList)
    End Function

    ''' <summary>
    '''     Determines whether the current user is a member of roles designated by a delimited list of roles.
    ''' 
    '''     Optional caller-specified delimiter may be supplied. 
    ''' </summary>
    ''' <param name="roleList">Comma delimited list of roles.</param>
    ''' <returns>true if current user is a member of one or more of the roles in the role list.</returns>
    Public Function IsInRoles(roleList As String, delimiter As Char) As Boolean
        Return _provider.IsInRoles(roleList, delimiter)
    End Function

    ''' <summary>
    '''     Determines whether the current user is a member of all roles designated by a delimited list of roles.   
    ''' 
    '''     Comma is assumed to be the delimiter.
    ''' </summary>
    ''' <param name="roleList">Comma delimited list of roles.</param>
    ''' <returns>true if current user is a member of all of the roles in the role list.</returns>
    Public Function IsInAllRoles(roleList As String) As Boolean
        Return _provider.IsInAllRoles(roleList)
    End Function


    ''' <summary>
    '''     Determines whether the current user is a member of all roles designated by a delimited list of roles.
    ''' 
    '''     Optional caller-specified delimiter may be supplied. 
    ''' </summary>
    ''' <param name="roleList">Comma delimited list of roles.</param>
    ''' <returns>true if current user is a member of all of the roles in the role list.</returns>
    Public Function IsInAllRoles(roleList As String, delimiter As Char) As Boolean
        Return _provider.IsInAllRoles(roleList, delimiter)
    End Function

    ''' <summary>
    '''     Determines whether the specified user is a member of roles designated by a delimited list of roles.   
    ''' 
    '''     Comma is assumed to be the delimiter.
    ''' </summary>
    ''' <param name="userName">The user name.</param>
    ''' <param name="roleList">Comma delimited list of roles.</param>
    ''' <returns>true if the specified user is a member of one or more of the roles in the role list.</returns>
    Public Function IsUserInRoles(userName As String, roleList As String) As Boolean
        Return _provider.IsUserInRoles(userName, roleList)
    End Function

    ''' <summary>
    '''     Determines whether a specified user is a member of roles designated by a delimited list of roles.
    ''' 
    '''     Optional caller-specified delimiter may be supplied. 
    ''' </summary>
    ''' <param name="userName">autehnticated user name.</param>
    ''' <param name="roleList">Comma delimited list of roles.</param>
    ''' <returns>true if the specified user is a member of one or more of the roles in the role list.</returns>
    Public Function IsUserInRoles(userName As String, roleList As String, delimiter As Char) As Boolean
        Return _provider.IsUserInRoles(userName, roleList, delimiter)
    End Function

    ''' <summary>
    '''     Determines whether the specified user is a member of all roles designated by a delimited list of roles.   
    ''' 
    '''     Comma is assumed to be the delimiter.
    ''' </summary>
    ''' <param name="userName">autehnticated user name.</param>
    ''' <param name="roleList">Comma delimited list of roles.</param>
    ''' <returns>true if the specified user is a member of all of the roles in the role list.</returns>
    Public Function IsUserInAllRoles(userName As String, roleList As String) As Boolean
        Return _provider.IsUserInAllRoles(userName, roleList)
    End Function


    ''' <summary>
    '''     Determines whether a specified user is a member of all roles designated by a delimited list of roles.
    ''' 
    '''     Optional caller-specified delimiter may be supplied. 
    ''' </summary>
    ''' <param name="userName">autehnticated user name.</param>
    ''' <param name="roleList">Comma delimited list of roles.</param>
    ''' <returns>true if the specified user is a member of all of the roles in the role list.</returns>
    Public Function IsUserInAllRoles(userName As String, roleList As String, delimiter As Char) As Boolean
        Return _provider.IsUserInAllRoles(userName, roleList, delimiter)
    End Function

    ''' <summary>
    '''     Determine the users, roles, or role groups represented within an access list
    ''' </summary>
    ''' <param name="accessList">The access list from which to get names</param>
    ''' <returns>IEnumerable(Of String) containing the users, roles and/or role groups ' represented by the named access list.</returns>
    Public Function GetListNames(accessList As String) As IEnumerable(Of String)
        Return _provider.GetListNames(accessList)
    End Function

    ''' <summary>
    '''     Determine the user ids from a {U: ,} and {R:n,} formatted access list
    ''' </summary>
    ''' <param name="accessList">The access list from which to get user ids</param>
    ''' <returns>IEnumerable(Of Integer) containing the user ids found in the access list.</returns>
    Public Function GetUserIds(accessList As String) As IEnumerable(Of Integer)
        Return _provider.GetUserIds(accessList)
    End Function

    ''' <summary>
    ''' Update activity informaiton for a user
    ''' </summary>
    ''' <param name="userId">The Id of the user for which information will be updated</param>
    ''' <param name="updateLogin">When set to True, the last login date of the user is updated if it lies further back than the online time window
    ''' </param>
    Public Sub UpdateUserActivity(ByVal userId As Integer, ByVal updateLogin As Boolean)
        Dim u As System.Web.Security.MembershipUser
        ' Passing True for userIsOnline makes the membership provider update the user's last
        ' activity date on every call, even when updateLogin is False. The Integer id is
        ' passed as the provider user key, so the configured membership provider must key
        ' users by integer.
        u = System.Web.Security.Membership.GetUser(userId, True)
        If updateLogin Then
            'If we get here it means we should update the users last login activity date
            Dim currentlyOnline As Integer = System.Web.Security.Membership.UserIsOnlineTimeWindow
            ' Example: with a window of 15 minutes the threshold is 19. A last login 18
            ' minutes ago is left alone; one 19 or more minutes ago is overwritten.
            currentlyOnline = currentlyOnline + 4 'give it a few minutes fudge factor
            ' An unknown user id makes GetUser return Nothing, and nothing further happens.
            If u IsNot Nothing Then
                ' Both sides are local time, matching the DateTime.Now written below.
                If DateAndTime.DateDiff(DateInterval.Minute, u.LastLoginDate, DateAndTime.Now) >= currentlyOnline Then
                    'update last login date
                    u.LastLoginDate = System.DateTime.Now
                    'and only update if not currently online
                    System.Web.Security.Membership.UpdateUser(u)
                End If
            End If
        End If
    End Sub
End Module
