' Decides whether a user holds the roles in semicolon-separated access lists, whose tokens are
' "uN" for a user id, "pN" for a role group id, or a bare number for a role id, and turns such
' lists into display names or approved user ids. The Is*InRoles overloads split the list and pass
' each token to TestUserInRole (dynamic roles, then a static cache, then GetUserInRoleResult) or
' straight to TestUserAccess, which queries the Roles API. Dynamic roles are an access list that
' SetDynamicRoles keeps in a per-user MachineKey-protected cookie, read back by ReadDynamicRoles
' and expanded by GetAllRoles.
Imports System.Web
Imports System.Web.UI
Imports System.Web.Security
Imports System.Collections.Generic
Imports System.Text
Imports DrataVia.Objects
Imports DrataVia.Objects.Interfaces
Imports DrataVia.Monitoring
Imports DrataVia.Providers
Imports DrataVia.AccessManagement
Imports DrataVia.Library
Imports User = DrataVia.Objects.User

''' <summary>
''' Base class for access control. Implements a complete generic filter using role and user conditions.
''' </summary>
Public Class WFFAccessControlProvider
    Inherits AccessControlProviderBase

    Public Sub New()
        MyBase.New()
    End Sub

    Public Overrides ReadOnly Property AccessControl As AccessControlBase
        Get
            ' LoadControl builds a new control on every read, so callers never share an
            ' instance between two reads. It is loaded by the page being served, where there is one,
            ' since on Mono a loaded control keeps the page that loaded it (and that page's ScriptManager).
            Dim accessPage As Page = If(TryCast(HttpContext.Current?.Handler, Page), New Page)
            Dim cAccess As AccessControlBase = CType(accessPage.LoadControl("/WFControls/BaseAccessList.ascx"), AccessControlBase)

            Return cAccess
        End Get
    End Property

    ''' <summary>
    ''' Uses a semicolon as the token delimiter; the three-argument overload holds the logic.
    ''' </summary>
    Public Overrides Function IsInAllRoles(ByVal RoleList As String) As Boolean
        Return Me.IsInAllRoles(RoleList, ";"c)
    End Function

    ''' <summary>
    ''' Every non-blank token must pass TestUserAccess for the current user name, so tokens go to
    ''' the Roles check as given, without the dynamic-role and cache steps that IsInRoles adds
    ''' through TestUserInRole; an empty list passes.
    ''' </summary>
    Public Overrides Function IsInAllRoles(ByVal RoleList As String, ByVal Delimiter As Char) As Boolean

        If String.IsNullOrWhiteSpace(RoleList) Then
            Return True
        End If

        ' Delimiter is a Char converted to String here, so a space, tab or other whitespace
        ' delimiter makes the method return False.
        If String.IsNullOrWhiteSpace(Delimiter) Then
            Return False
        End If

        ' For example "1;;4" splits into "1", "" and "4"; the empty middle token is skipped, and
        ' both 1 and 4 must pass.
        Dim Roles As String() = RoleList.Split(Delimiter)
        Dim currentUser As String = String.Empty
        ' A missing context, user or identity, or a null name, all leave the user name empty.
        If HttpContext.Current IsNot Nothing AndAlso HttpContext.Current.User IsNot Nothing AndAlso HttpContext.Current.User.Identity IsNot Nothing Then currentUser = If(HttpContext.Current.User.Identity.Name, String.Empty)

        For i As Integer = 0 To UBound(Roles)
            If Not String.IsNullOrWhiteSpace(Roles(i)) Then
                ' This overload passes the current user name, which is empty when no user
                ' is signed in, so the TestUserAccess rules for a blank name then apply.
                If TestUserAccess(currentUser, Roles(i)) = False Then
                    Return False
                End If
            End If
        Next

        Return True
    End Function

    Public Overrides Function IsInRoles(ByVal RoleList As String) As Boolean
        Return Me.IsInRoles(RoleList, ";"c)
    End Function

    ''' <summary>
    ''' Returns True on the first non-blank token that TestUserInRole accepts. The empty check here
    ''' is IsNullOrEmpty, so a list of only spaces returns False, while IsInAllRoles returns True
    ''' for it.
    ''' </summary>
    Public Overrides Function IsInRoles(ByVal RoleList As String, ByVal Delimiter As Char) As Boolean

        If String.IsNullOrEmpty(RoleList) Then Return True
        If String.IsNullOrWhiteSpace(Delimiter) Then Return False

        Dim userRoles As String() = RoleList.Split(Delimiter)

        For i As Integer = 0 To UBound(userRoles)
            ' With no current HttpContext no token can match, so the result is False.
            If Not String.IsNullOrWhiteSpace(userRoles(i)) AndAlso
                HttpContext.Current IsNot Nothing AndAlso
                TestUserInRole(HttpContext.Current.User.Identity.Name, userRoles(i)) Then

                Return True
            End If
        Next

        'user is not in any of the provided roles
        Return False
    End Function

    Public Overrides Function IsUserInAllRoles(ByVal username As String, ByVal RoleList As String) As Boolean
        Return Me.IsUserInAllRoles(username, RoleList, ";"c)
    End Function

    ''' <summary>
    ''' Same all-tokens rule as IsInAllRoles, but for an explicit user name rather than the current
    ''' one.
    ''' </summary>
    Public Overrides Function IsUserInAllRoles(ByVal username As String, ByVal RoleList As String, ByVal Delimiter As Char) As Boolean

        If String.IsNullOrWhiteSpace(RoleList) Then Return True
        If String.IsNullOrWhiteSpace(Delimiter) Then Return False
        Dim userRoles As String() = RoleList.Split(Delimiter)

        For i As Integer = 0 To UBound(userRoles)
            If Not String.IsNullOrWhiteSpace(userRoles(i)) AndAlso
                    TestUserAccess(username, userRoles(i)) = False Then
                Return False
            End If
        Next

        Return True
    End Function

    Public Overrides Function IsUserInRoles(ByVal username As String, ByVal RoleList As String) As Boolean

        Return Me.IsUserInRoles(username, RoleList, ";"c)
    End Function

    ''' <summary>
    ''' Any-match counterpart of IsUserInAllRoles, going through TestUserInRole for the given name;
    ''' a blank user name makes every token fail there.
    ''' </summary>
    Public Overrides Function IsUserInRoles(ByVal username As String, ByVal RoleList As String, ByVal Delimiter As Char) As Boolean
        If String.IsNullOrWhiteSpace(RoleList) Then Return True
        If String.IsNullOrWhiteSpace(Delimiter) Then Return False

        Dim userRoles As String() = RoleList.Split(Delimiter)

        For i As Integer = 0 To UBound(userRoles)
            If Not String.IsNullOrWhiteSpace(userRoles(i)) AndAlso
                   TestUserInRole(username, userRoles(i)) Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Test if a user is listed on a role group or in a specific role for well being.
    ''' </summary>
    ''' <param name="Username">The username containing the roles to the matched.</param>
    ''' <param name="userRole">A string with the role (or role group) to be matched. This parameter is expected as the role format below:
    ''' rXXY, where:
    ''' XX and Y parameters all numbers. If no Y value is used, then the default user group of the user application is defined.
    ''' XX is the role group (if none is matched, then it is just the same as if Y is not provided) and
    ''' Y is the specific role within the group. If Y is null, then it is a role group test only</param>
    Private Function TestUserInRole(ByVal Username As String, ByVal userRole As String) As Boolean

        ' A blank user never matches, while a blank role always does; both checks come before any
        ' cache key is built.
        If String.IsNullOrWhiteSpace(Username) Then Return False
        If String.IsNullOrWhiteSpace(userRole) Then Return True

        '1- Look if this is going to be a dynamic role
        Dim dr As Boolean? = TestDynamicRoles(Username, userRole)
        ' A dynamic-roles answer, when there is one, wins and is not cached, since it depends on
        ' the request's cookie.
        If dr.HasValue Then Return dr.Value

        ' The key holds both names, so user "ann" with role "p3" gives
        ' WF.AccessManagement.UserRole.ann.p3, and each pair is resolved once.
        Dim sKey As String = String.Format("WF.AccessManagement.UserRole.{0}.{1}", Username, userRole)
        If CacheManagement.GetFromCache(sKey) IsNot Nothing Then Return DirectCast(CacheManagement.GetFromCache(sKey), Boolean)

        '2- access control with roles and users
        Dim atest = GetUserInRoleResult(Username, userRole)
        ' Only reached when GetUserInRoleResult returns; if it throws, the exception passes up and
        ' nothing is cached.
        CacheManagement.SaveToCache(sKey, atest, CacheManagement.CacheType.Static, Nothing)
        Return atest
    End Function

    ''' <summary>
    ''' Returns Nothing to mean no dynamic-role answer, so the caller falls back to the normal
    ''' checks; this happens with no signed-in current user, for "u" tokens, or when the user has no
    ''' cookie. Once the cookie exists, the answer is True or False from its roles alone.
    ''' </summary>
    Private Function TestDynamicRoles(ByVal userName As String, ByVal roleName As String) As Boolean?

        'This is for version that do not have a current user logged in
        If HttpContext.Current Is Nothing OrElse
           HttpContext.Current.User Is Nothing OrElse
           HttpContext.Current.User.Identity Is Nothing OrElse
           String.IsNullOrWhiteSpace(HttpContext.Current.User.Identity.Name) OrElse
           roleName.ToLower().StartsWith("u") Then Return Nothing

        ' The cookie name comes from the userName argument, while the guard above only checks that
        ' some current user is signed in.
        Dim drc As String = String.Format("DynamicRoles.{0}", userName)

        If HttpContext.Current.Request.Cookies(drc) Is Nothing Then Return Nothing
        ' An unreadable or tampered cookie yields Nothing, which GetAllRoles turns into an empty
        ' list, so every token then answers False.
        Dim accessList As String = ReadDynamicRoles(userName, HttpContext.Current.Request.Cookies(drc).Value)

        Dim dynamicRoles As IEnumerable(Of Integer) = GetAllRoles(accessList)

        Dim res As Boolean? = False

        ' A "p" token matches when any role id of that group is among the dynamic roles; for
        ' example "p3" with group roles 8 and 9 passes if the cookie list expands to include 9.
        If roleName.ToLower().StartsWith("p") Then
            Dim additionalFields As New List(Of String) From {"Roles(0).Id"}
            Dim rg As IRoleGroup = RoleManager.RoleGroupManagement.GetRoleGroup(CInt(roleName.ToLower().Replace("p", String.Empty)), additionalFields)
            If rg IsNot Nothing Then
                For i = 0 To rg.Roles.Count - 1
                    If dynamicRoles.Contains(rg.Roles(i).Id) Then
                        res = True
                        Exit For
                    End If
                Next
            End If
        ElseIf IsNumeric(roleName) AndAlso dynamicRoles.Contains(CInt(roleName)) Then
            res = True
        End If

        Return res
    End Function

    ''' <summary>
    ''' Expands an access list into distinct role ids: numeric tokens are kept, "p" tokens add the
    ''' ids of the group's roles, and other tokens such as "u" ones are dropped. For example
    ''' "5;p2;u7", with group 2 holding roles 8 and 5, gives 5 and 8.
    ''' </summary>
    Private Function GetAllRoles(ByVal accessList As String) As IEnumerable(Of Integer)
        Dim accessMList As New List(Of Integer)

        If String.IsNullOrWhiteSpace(accessList) Then Return accessMList

        'cache
        Dim sKey As String = String.Format("DynamicRoles.AllRoles.{0}", accessList)

        If CacheManagement.GetFromCache(sKey) IsNot Nothing Then Return CType(CacheManagement.GetFromCache(sKey), IEnumerable(Of Integer))

        Dim alAccess As New List(Of String)
        alAccess.AddRange(accessList.Split(";"c))

        For i As Integer = 0 To alAccess.Count - 1
            If Not String.IsNullOrWhiteSpace(alAccess(i)) Then
                If IsNumeric(alAccess(i)) Then
                    If Not accessMList.Contains(CInt(alAccess(i))) Then
                        accessMList.Add(CInt(alAccess(i)))
                    End If
                ElseIf alAccess(i).ToLower().StartsWith("p") Then
                    Dim additionalFields As New List(Of String) From {"Roles(0).Id"}
                    Dim rg As IRoleGroup = RoleManager.RoleGroupManagement.GetRoleGroup(CInt(alAccess(i).ToLower().Replace("p", String.Empty)), additionalFields)
                    If rg IsNot Nothing Then
                        For f = 0 To rg.Roles.Count - 1
                            If Not accessMList.Contains(rg.Roles(f).Id) Then accessMList.Add(rg.Roles(f).Id)
                        Next
                    End If
                End If
            End If
        Next

        CacheManagement.SaveToCache(sKey, accessMList, CacheManagement.CacheType.Static, Nothing)

        Return accessMList
    End Function

    ''' <summary>
    ''' Decides membership without dynamic roles: an unknown user fails, "uN" compares the user's id
    ''' with N, "pN" passes when the user is in the group directly or passes TestUserAccess for any
    ''' of its role ids, and other tokens go to TestUserAccess.
    ''' </summary>
    Private Function GetUserInRoleResult(ByVal UserName As String, ByVal RoleName As String) As Boolean

        Try
            Dim u As IUserBase = AccessManagement.AdvancedManagement.UserBaseManager.GetUser(UserName, Nothing, False)

            If u Is Nothing Then Return False

            'CustomRoleManager overrides the standard
            If Settings.GetSetting(Of Boolean)("WFFramework.CustomRoleManager", False) Then
                Return TestUserAccess(UserName, RoleName)
            End If

            If RoleName.ToLower().StartsWith("u") Then
                If u.Id <> Integer.Parse(RoleName.Replace("u", String.Empty)) Then
                    Return False
                Else
                    Return True
                End If
            ElseIf RoleName.ToLower().StartsWith("p") Then
                Dim additionalFields As New List(Of String) From {"Users(0).Id", "Roles(0).Id"}
                Dim rg As IRoleGroup = RoleManager.RoleGroupManagement.GetRoleGroup(CInt(RoleName.ToLower().Replace("p", String.Empty)), additionalFields)
                If rg Is Nothing Then Return False
                ' Direct group membership is tried before walking the group's roles.
                If rg.Users.Contains(u) Then Return True

                For f As Integer = 0 To rg.Roles.Count - 1
                    If TestUserAccess(UserName, rg.Roles(f).Id.ToString) Then Return True
                Next
            Else
                Return TestUserAccess(UserName, RoleName)
            End If

            'The final result should be false
            Return False
        Catch ex As Exception
            ' Failures are logged with the user and role in the source name, then rethrown to the
            ' caller.
            Events.Raise(EventTypes.Error, String.Format("AccessManagement.GetUserInRoleResult({0}/{1})", UserName, RoleName), ex.ToString, EventCodes.Generic_System_Error, Nothing)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Test access for a given role - this is a module level UserName check
    ''' </summary>
    ''' <param name="RoleName">String containing the group name to be tested (Administrators)</param>
    Private Function TestUserAccess(ByVal RoleName As String) As Boolean
        ' Passes an empty user name, so without the custom role manager only an empty role or -6
        ' passes; with it, the current user is tested.
        Return TestUserAccess("", RoleName)
    End Function

    ''' <summary>
    ''' Test access for the given user and role in parameters
    ''' </summary>
    ''' <param name="UserName">UserName as String</param>
    ''' <param name="RoleName">Role Name as String</param>
    Private Function TestUserAccess(ByVal UserName As String, ByVal RoleName As String) As Boolean
        ' With the custom role manager, an empty user name falls to the single-argument
        ' Roles.IsUserInRole, which tests the current user.
        If Settings.GetSetting(Of Boolean)("WFFramework.CustomRoleManager", False) Then
            If Not String.IsNullOrEmpty(UserName) Then Return Roles.IsUserInRole(UserName, RoleName)

            Return Roles.IsUserInRole(RoleName)
        End If

        ' Outside the custom role manager, an empty role passes, role -6 passes only for a blank
        ' user name and role -2 only for a non-blank one; any other role needs a non-blank user
        ' whom the Roles API places in that role.
        If String.IsNullOrEmpty(RoleName) Then Return True
        ' For example, token "-6" with user "" returns True, and the same token with "ann" returns
        ' False.
        If IsNumeric(RoleName) AndAlso Integer.Parse(RoleName) = -6 Then Return String.IsNullOrWhiteSpace(UserName)
        If IsNumeric(RoleName) AndAlso Integer.Parse(RoleName) = -2 Then Return Not String.IsNullOrWhiteSpace(UserName)

        If Not String.IsNullOrWhiteSpace(UserName) Then
            Return Roles.IsUserInRole(UserName, RoleName)
        End If

        Return False
    End Function

    ''' <summary>
    ''' Maps each token to a display name: "u" tokens to the user's full name, "p" tokens to the
    ''' group name, numeric tokens to the role name. Blank or unfound names and duplicates are
    ''' skipped, other tokens are ignored, and the "u" and "p" prefixes are matched case-sensitively
    ''' here.
    ''' </summary>
    Public Overrides Function GetListNames(ByVal accessList As String) As IEnumerable(Of String)
        If String.IsNullOrWhiteSpace(accessList) Then Return New List(Of String)
        Dim alList As New List(Of String)
        Dim alAccess As New List(Of String)
        alAccess.AddRange(accessList.Split(";"c))

        For Each sUser As String In alAccess
            If sUser.StartsWith("u") Then
                Dim tmpUser As IUserInfo = AccessManagement.AdvancedManagement.UserInfoManager.GetUser(CInt(sUser.Replace("u", String.Empty)))

                If tmpUser IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(tmpUser.FullName) AndAlso Not alList.Contains(tmpUser.FullName) Then
                    alList.Add(tmpUser.FullName)
                End If

                Continue For
            End If

            If sUser.StartsWith("p") Then
                Dim tmpGroup As IRoleGroup = RoleManager.RoleGroupManagement.GetRoleGroup(CInt(sUser.Replace("p", String.Empty)))

                If tmpGroup IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(tmpGroup.Name) AndAlso Not alList.Contains(tmpGroup.Name) Then
                    alList.Add(tmpGroup.Name)
                End If

                Continue For
            End If

            If IsNumeric(sUser) Then
                Dim tmpRole As IRole = AccessManagement.RoleManager.RoleManagement.GetRole(CInt(sUser))

                If tmpRole IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(tmpRole.Name) AndAlso Not alList.Contains(tmpRole.Name) Then
                    alList.Add(tmpRole.Name)
                End If

                Continue For
            End If
        Next

        ' Sorted so the output order does not depend on the token order.
        Return (From l In alList Select l Order By l).ToList()
    End Function

    ''' <summary>
    ''' Collects distinct user ids: "u" tokens directly, "p" tokens from the group's users plus the
    ''' users of each role in it, and numeric tokens from that role's users. Ids are then kept only
    ''' for users that UserManager finds and that are approved.
    ''' </summary>
    Public Overrides Function GetUserIds(ByVal accessList As String) As IEnumerable(Of Integer)
        If String.IsNullOrWhiteSpace(accessList) Then Return New List(Of Integer)

        Dim alList As New List(Of Integer)
        Dim alAccess As New List(Of String)
        alAccess.AddRange(accessList.Split(";"c))

        'Add all users
        For Each sUser As String In alAccess
            If sUser.StartsWith("u") Then
                Dim iUser As Integer = CInt(sUser.Replace("u", String.Empty))
                If Not alList.Contains(iUser) Then alList.Add(iUser)
            ElseIf sUser.StartsWith("p") Then
                Dim additionalFields As New List(Of String) From {"Users(0).Id", "Roles(0).Id"}
                Dim rgGroup As IRoleGroup = RoleManager.RoleGroupManagement.GetRoleGroup(CInt(sUser.Replace("p", String.Empty)), additionalFields)

                ' The role lookups that follow, inside this group, ask only for user ids.
                additionalFields = New List(Of String) From {"Users(0).Id"}

                If rgGroup IsNot Nothing Then
                    For u As Integer = 0 To rgGroup.Users.Count - 1
                        If Not alList.Contains(rgGroup.Users(u).Id) Then alList.Add(rgGroup.Users(u).Id)
                    Next

                    For r As Integer = 0 To rgGroup.Roles.Count - 1
                        Dim rolObj As IRole = RoleManager.RoleManagement.GetRole(rgGroup.Roles(r).Id, additionalFields)
                        If rolObj IsNot Nothing Then
                            For rU As Integer = 0 To rolObj.Users.Count - 1
                                If Not alList.Contains(rolObj.Users(rU).Id) Then alList.Add(rolObj.Users(rU).Id)
                            Next
                        End If
                    Next
                End If
            ElseIf IsNumeric(sUser) Then
                Dim additionalFields As New List(Of String) From {"Users(0).Id"}
                Dim accessRole As IRole = RoleManager.RoleManagement.GetRole(CInt(sUser), additionalFields)

                If accessRole IsNot Nothing Then
                    For rU As Integer = 0 To accessRole.Users.Count - 1
                        If Not alList.Contains(accessRole.Users(rU).Id) Then alList.Add(accessRole.Users(rU).Id)
                    Next
                End If
            End If
        Next

        If alList IsNot Nothing And alList.Any Then
            ' Walks backwards so RemoveAt does not shift items not yet visited.
            For ul As Integer = alList.Count - 1 To 0 Step -1
                Dim tmpUser As User = UserManager.GetUser(alList(ul).ToString, False)
                If tmpUser Is Nothing OrElse tmpUser.IsApproved = False Then
                    alList.RemoveAt(ul)
                End If
            Next
        End If

        Return alList
    End Function

    ''' <summary>
    ''' Stores the access list for the signed-in current user in a cookie named after that user;
    ''' does nothing when there is no such user.
    ''' </summary>
    Public Overrides Sub SetDynamicRoles(ByVal accessList As String)
        If HttpContext.Current IsNot Nothing AndAlso
           HttpContext.Current.User IsNot Nothing AndAlso
           HttpContext.Current.User.Identity IsNot Nothing AndAlso
           Not String.IsNullOrWhiteSpace(HttpContext.Current.User.Identity.Name) Then

            Dim drc As String = String.Format("DynamicRoles.{0}", HttpContext.Current.User.Identity.Name)

            ' An empty list clears dynamic roles by giving the cookie an expiry one minute in the
            ' past.
            If String.IsNullOrWhiteSpace(accessList) Then
                If HttpContext.Current.Response.Cookies(drc) IsNot Nothing Then
                    HttpContext.Current.Response.Cookies(drc).Expires = Now.AddMinutes(-1)
                End If
            Else
                Dim cDR As New HttpCookie(drc)
                ' The value is protected for this user name, so it can only be read back under the
                ' same name.
                cDR.Value = ProtectDynamicRoles(HttpContext.Current.User.Identity.Name, accessList)

                HttpContext.Current.Response.Cookies.Add(cDR)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the current user's plain access list from the cookie, or Nothing when there is no
    ''' signed-in user, no cookie, or the value cannot be read.
    ''' </summary>
    Public Overrides Function GetCurrentDynamicRole() As String
        If HttpContext.Current Is Nothing OrElse
           HttpContext.Current.User Is Nothing OrElse
           HttpContext.Current.User.Identity Is Nothing OrElse
           String.IsNullOrWhiteSpace(HttpContext.Current.User.Identity.Name) Then Return Nothing

        Dim drc As String = String.Format("DynamicRoles.{0}", HttpContext.Current.User.Identity.Name)

        If HttpContext.Current.Request.Cookies(drc) IsNot Nothing Then
            Return ReadDynamicRoles(HttpContext.Current.User.Identity.Name, HttpContext.Current.Request.Cookies(drc).Value)
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' The UTF-8 bytes of the list are protected by MachineKey with the purposes "DynamicRoles" and
    ''' the user name, then URL-token encoded so the result can be used as a cookie value.
    ''' </summary>
    Private Shared Function ProtectDynamicRoles(ByVal userName As String, ByVal accessList As String) As String
        Dim data As Byte() = Encoding.UTF8.GetBytes(accessList)
        Return HttpServerUtility.UrlTokenEncode(MachineKey.Protect(data, "DynamicRoles", userName))
    End Function

    ''' <summary>
    ''' Reverses ProtectDynamicRoles; blank input, a value that does not decode, or one protected
    ''' for another user or purpose all yield Nothing, the last through the caught exception.
    ''' </summary>
    Private Shared Function ReadDynamicRoles(ByVal userName As String, ByVal cookieValue As String) As String
        If String.IsNullOrWhiteSpace(cookieValue) Then Return Nothing
        Try
            Dim data As Byte() = HttpServerUtility.UrlTokenDecode(cookieValue)
            If data Is Nothing Then Return Nothing
            Return Encoding.UTF8.GetString(MachineKey.Unprotect(data, "DynamicRoles", userName))
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
End Class
