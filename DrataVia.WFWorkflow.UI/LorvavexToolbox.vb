' Exposes an ASMX web service for listing workflow items, child items and attachments, building
' attachment download links, and managing users and roles. Each user and role operation first
' passes the caller's key to IsManagementKey; on a mismatch it returns 0, "EXEC_FAILED" or
' nothing, and does no work. AddUser and AddUserComplete both hand off to AddUserInternal. It
' validates the input, writes the profile record, then creates the membership account linked to it
' by id, and deletes the profile again if the membership step fails. The listing methods wrap
' domain interfaces in serializable ItemWorkflow or Anexos arrays.
Imports System.Reflection
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Web.Script.Services
Imports System.Web.Security
Imports DrataVia.WFWorkflow.Objects.Interfaces
Imports DrataVia.WFWorkflow.Objects.Listagens
Imports DrataVia.AccessManagement
Imports DrataVia.DataMapper
Imports DrataVia.DataMapper.DMPAttributes.Interfaces
Imports DrataVia.Library
Imports DrataVia.Monitoring
Imports DrataVia.Objects
Imports DrataVia.Objects.Interfaces
Imports DrataVia.ValdaRex.Management
Imports DrataVia.ValdaRex.PortalCore.Handlers
Imports DrataVia.ValdaRex.PortalCore.Security

<WebService(Namespace:="http://tempuri.org/")> <WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)> <ToolboxItem(False)> Public Class LorvavexToolbox
    Inherits WebService

    <WebMethod()>
    Public Function ListItems(processId As Integer, includeFinished As Boolean) As ItemWorkflow()
        Dim itens As IEnumerable(Of IWItemWorkflow) = Services.ItemWorkflow.List(processId, includeFinished)
        ' The null-conditional makes the method return Nothing, not an empty array, when the
        ' service returns Nothing.
        Return itens?.Select(Function(i) New ItemWorkflow(i)).ToArray
    End Function

    <WebMethod()>
    Public Function ListAttachments(processId As Integer, subprocessId As Integer, includeFinished As Boolean) As Anexos()
        Dim itens As IEnumerable(Of IWAnexo) = Services.ItemWorkflow.Anexo.ListAll(processId, subprocessId, True, includeFinished)
        ' Same as ListItems: a Nothing result from ListAll yields Nothing, and otherwise each
        ' IWAnexo is wrapped in an Anexos.
        Return itens?.Select(Function(i) New Anexos(i)).ToArray
    End Function

    <WebMethod()>
    Public Function ListChild(parentItemWorkflowId As Integer, includeFinished As Boolean) As ItemWorkflow()
        Dim itens As IEnumerable(Of IWItemWorkflow) = Services.ItemWorkflow.ListChildren(parentItemWorkflowId, includeFinished)
        Return itens?.Select(Function(i) New ItemWorkflow(i)).ToArray
    End Function

    ''' <summary>
    ''' Builds a DataTable named "SERIALIZED" with one column per public property of TSource, named
    ''' after the property. Each element of source becomes one row.
    ''' </summary>
    Private Function ConvertToDataTable(Of TSource)(ByVal source As IEnumerable(Of TSource)) As DataTable
        Dim props As PropertyInfo() = GetType(TSource).GetProperties
        Dim dataTable As System.Data.DataTable = New System.Data.DataTable With {
            .TableName = "SERIALIZED"
        }
        ' DataColumn does not accept Nullable(Of T) types, so GetColumnType maps each property
        ' type to one it can hold.
        dataTable.Columns.AddRange(props.Select(Function(p) New DataColumn(p.Name, GetColumnType(p.PropertyType))).ToArray())

        ' Values are read from the same props array that defined the columns, so each value lands
        ' in the column of its property.
        source.ToList.ForEach(Function(i As TSource) dataTable.Rows.Add(props.Select(Function(p As PropertyInfo) p.GetValue(i, Nothing)).ToArray()))
        Return dataTable

    End Function


    ''' <summary>
    ''' Matches on the lower-cased full type name. Non-nullable types pass through unchanged.
    ''' Nullable(Of DateTime) contains "date" and becomes DateTime, and Nullable(Of Boolean) becomes
    ''' Boolean. Any other nullable, such as Nullable(Of Integer) or Nullable(Of Decimal), becomes
    ''' String.
    ''' </summary>
    Private Function GetColumnType(baseType As Type) As Type
        If Not baseType.FullName.ToLower.Contains("nullable") Then
            Return baseType
        Else
            If baseType.FullName.ToLower.Contains("date") Then
                Return GetType(DateTime)
            ElseIf baseType.FullName.ToLower.Contains("boolean") Then
                Return GetType(Boolean)
            Else
                Return GetType(String)
            End If
        End If
    End Function

    <WebMethod()>
    <ScriptMethod(UseHttpGet:=True)>
    Public Sub CreateTrainingUsers(managementKey As String, ByVal numPortals As Integer)
        If Not IsManagementKey(managementKey) Then
            Return
        End If
        ' With numPortals = 3 this creates portals EMPRESA_1 to EMPRESA_3, each with one user
        ' numbered to match. Zero or a negative count creates nothing.
        For i As Integer = 1 To numPortals
            Dim objPortal As New ValdaRex.ValueObjects.Portal
            With objPortal
                .Alias = $"EMPRESA_{i}"
                .Folder = $"EMPRESA_{i}"
                .Name = $"Empresa {i}"
            End With
            Dim portalID As Integer = ValdaRex.Management.Portal.Create(objPortal, True, String.Empty, False, 0)
            ' Finds the roles owned by the new portal and takes the first of them, which is
            ' appended to the user's roles below.
            Dim portalFilter = Filter.CreateFilter(Expressions.CreateFilter("Owner", IListFilter.CompareType.eEqualTo, portalID, True))
            Dim objRole = RoleManager.RoleManagement.ListRoles(Nothing, portalFilter, 0, 0, Nothing).FirstOrDefault
            Dim objUserInfo As IUserInfo = AdvancedManagement.UserInfoManager.GetUserObject
            With objUserInfo
                .Company = $"Empresa {i}"
                .Email = $"usuario{i}@empresa{i}.com"
                .FullName = $"Usuario {i}"
                .Location = 1
                .Login = $"usuario{i}"
                .Owner = portalID
                .SystemUser = False
                .WinUser = False
            End With
            Dim UserID As Integer = AdvancedManagement.UserInfoManager.AddUser(objUserInfo)
            Dim status As Web.Security.MembershipCreateStatus
            ' The profile id is passed as the provider user key, which ties the membership account
            ' to the profile record created just above.
            Global.System.Web.Security.Membership.CreateUser(objUserInfo.Login, "lorvavex1234", objUserInfo.Email, "NOQUESTIONSET", "ValdaRex1234", True, UserID, status)
            Dim roles As New List(Of Integer)
            roles.Add(-4)
            roles.Add(-3)
            roles.Add(objRole.Id)
            RoleManager.RoleManagement.AppendRolestoUser(UserID, roles)
        Next
    End Sub

        ''' <summary>
        ''' Returns the new profile id. It returns 0 when the key is wrong or when any step fails.
        ''' </summary>
        <WebMethod()>
    Public Function CreateUser(managementKey As String, userLogin As String, userName As String, password As String, email As String, grupos As String, approved As Boolean) As Integer

        If Not IsManagementKey(managementKey) Then
            Return 0
        End If

        Dim usuarioId As Integer = 0

        Try
            Dim objUserInfo As IUserInfo = AdvancedManagement.UserInfoManager.GetUserObject
            With objUserInfo
                .Company = ""
                .Email = email
                .FullName = userName
                .Location = 1
                .Login = userLogin
                .Owner = -1
                .SystemUser = False
                .WinUser = False
            End With
            usuarioId = AdvancedManagement.UserInfoManager.AddUser(objUserInfo)

            Dim status As Web.Security.MembershipCreateStatus
            Global.System.Web.Security.Membership.CreateUser(objUserInfo.Login, password, objUserInfo.Email, "NOQUESTIONSET", "ValdaRex1234", approved, usuarioId, status)
            ' A failed status is turned into an exception, so the catch block below removes the
            ' profile that was already written.
            If status <> Web.Security.MembershipCreateStatus.Success Then Throw New Exception(status.ToString())

            If Not String.IsNullOrWhiteSpace(grupos) Then
                ' Input "5;7;5;x" gives roles [5, 7]: blank and non-numeric entries are skipped
                ' and duplicates are dropped.
                Dim a_grupos() As String = grupos.Split(";"c)
                Dim subgrupos As New List(Of Integer)
                Dim iGrupo As Integer
                For iGrupo = 0 To UBound(a_grupos)
                    If Not String.IsNullOrWhiteSpace(a_grupos(iGrupo)) AndAlso IsNumeric(a_grupos(iGrupo)) Then
                        Dim subGrupo As Integer = CInt(a_grupos(iGrupo))
                        If Not subgrupos.Contains(subGrupo) Then
                            subgrupos.Add(subGrupo)
                        End If
                    End If
                Next
                RoleManager.RoleManagement.AppendRolestoUser(usuarioId, subgrupos)
            End If

            Return usuarioId
        Catch ex As Exception
            'FAILED CREATE USER
            Monitoring.Events.Raise(EventTypes.eExceptionIsRaised, "Service user creation", ex.ToString, EventCodes.GeneralFailure, Nothing)
            ' usuarioId is above zero only once AddUser has succeeded, so the delete runs only
            ' when there is a profile to remove.
            If usuarioId > 0 Then
                AdvancedManagement.UserInfoManager.DeleteUser(usuarioId)
            End If
        End Try
        Return 0

    End Function

    <WebMethod()>
    Public Function ApproveUser(managementKey As String, userLogin As String) As String
        Dim execFailed As String = "EXEC_FAILED"
        If Not IsManagementKey(managementKey) Then
            Return execFailed
        End If
        Dim user = Global.System.Web.Security.Membership.GetUser(userLogin)
        If user Is Nothing Then
            Return execFailed
        End If
        user.IsApproved = True
        Global.System.Web.Security.Membership.UpdateUser(user)

        Return user.UserName
    End Function

    <WebMethod()>
    Public Function RemoveUser(managementKey As String, userLogin As String) As Integer
        Dim userId As Integer = 0

        If Not IsManagementKey(managementKey) Then
            Return userId
        End If

        Dim user = Global.System.Web.Security.Membership.GetUser(userLogin)
        ' Only accounts that are not yet approved are removed. For an approved or unknown login
        ' the method returns 0 and deletes nothing.
        If user IsNot Nothing AndAlso Not user.IsApproved Then
            Dim u = AdvancedManagement.UserBaseManager.GetUser(userLogin, Nothing, False)
            If u IsNot Nothing Then
                userId = u.Id
                AdvancedManagement.UserInfoManager.DeleteUser(u.Id)
            End If
        End If

        Return userId
    End Function

    <WebMethod()>
    Public Function GetDownloadLink(itemWorkflowId As Integer, filePath As String) As String
        Dim path As String = Domain.Tools.Dados.GetItemPath(itemWorkflowId, False)
        ' The folder is normalised to end in exactly one separator. Because of that, a folder such
        ' as "…\12\" cannot prefix-match a sibling such as "…\123\".
        Dim folder As String = IO.Path.GetFullPath(path).TrimEnd(IO.Path.DirectorySeparatorChar) & IO.Path.DirectorySeparatorChar
        ' GetFullPath resolves ".." segments. With path "C:\data\12\" and filePath "..\13\a.pdf",
        ' the result is "C:\data\13\a.pdf", which fails the check and gives an empty string.
        If Not IO.Path.GetFullPath(path & filePath).StartsWith(folder) Then Return String.Empty
        Return DownloadHandler.GetLink(path & filePath, Services.ItemWorkflow.Anexo.GetDownloadExpireDate(), "")
    End Function

    <WebMethod()>
    Public Function AddUser(ByVal managementKey As String,
                            ByVal userName As String,
                            ByVal email As String,
                            ByVal login As String,
                            ByVal winlogon As String,
                            ByVal password As String) As Integer
        If Not IsManagementKey(managementKey) Then
            Return 0
        End If
        ' The location, portal and company are left at AddUserInternal's defaults.
        Return AddUserInternal(userName, email, login, winlogon, password)
    End Function

    <WebMethod()>
    Public Function AddUserComplete(ByVal managementKey As String,
                            ByVal userName As String,
                            ByVal email As String,
                            ByVal login As String,
                            ByVal winlogon As String,
                            ByVal password As String,
                            ByVal locationId As Integer,
                            ByVal portalId As Integer,
                            ByVal company As String) As Integer
        If Not IsManagementKey(managementKey) Then
            Return 0
        End If
        Return AddUserInternal(userName, email, login, winlogon, password, locationId, portalId, company)
    End Function

    ''' <summary>
    ''' This method has no WebMethod attribute, so it is not exposed as a service operation, and the
    ''' key check is done by its two callers. It returns the new profile id or throws; it never
    ''' returns 0.
    ''' </summary>
    Public Function AddUserInternal(ByVal userName As String,
                            ByVal email As String,
                            Optional ByVal login As String = Nothing,
                            Optional ByVal winlogon As String = Nothing,
                            Optional ByVal password As String = "Lorvavex#1234",
                            Optional ByVal locationId As Integer = 1,
                            Optional ByVal portalId As Integer = -1,
                            Optional ByVal company As String = Nothing) As Integer
        Try

            login = Library.User.ParseNumericLogin(login)
            winlogon = Library.User.ParseNumericLogin(winlogon)

            If userName.Length < 3 Then Throw New Exception("User name must have at least 3 characters!")

            ' With e-mail login enabled, the e-mail address replaces any login that was passed in.
            If ValdaRex.Management.Settings.AppSettings.EmailLogin Then
                login = email
            End If

            ' AndAlso binds tighter than OrElse, so there are three failing cases: forms
            ' authentication with no login, Windows authentication with no winlogon, or neither
            ' value given.
            If Not ValdaRex.Management.Settings.Request.IsWindowsAuthentication AndAlso String.IsNullOrEmpty(login) OrElse
               ValdaRex.Management.Settings.Request.IsWindowsAuthentication AndAlso String.IsNullOrEmpty(winlogon) OrElse
               String.IsNullOrEmpty(login) AndAlso String.IsNullOrEmpty(winlogon) Then
                Throw New Exception("Login information must be provided!")
            End If

            Dim objUserInfo As IUserInfo
            ' Under e-mail login the login lookup is skipped. A clash is then caught only by the
            ' unique-email check or by the membership status below.
            If Not ValdaRex.Management.Settings.AppSettings.EmailLogin Then
                If Not String.IsNullOrEmpty(login) Then
                    objUserInfo = AdvancedManagement.UserInfoManager.FindUser("Login", login)
                    If objUserInfo IsNot Nothing Then
                        If objUserInfo.Id <> 0 Then
                            Throw New Exception("Login duplicated !")
                        End If
                    End If
                End If
            End If

            If Not String.IsNullOrWhiteSpace(winlogon) Then
                ' A found record with Id 0 counts as no match, the same rule used for the login
                ' and e-mail lookups.
                objUserInfo = AdvancedManagement.UserInfoManager.FindUser("WinLogon", winlogon)
                If objUserInfo IsNot Nothing Then
                    If objUserInfo.Id <> 0 Then
                        If objUserInfo IsNot Nothing Then
                            If objUserInfo.Id <> 0 Then
                                Throw New Exception("Login duplicated !")
                            End If
                        End If
                    End If

                End If
            End If

            If Global.System.Web.Security.Membership.Provider.RequiresUniqueEmail Then
                objUserInfo = AdvancedManagement.UserInfoManager.FindUser("Email", email)
                If objUserInfo IsNot Nothing Then
                    If objUserInfo.Id <> 0 Then
                        Throw New Exception("Email duplicated !")
                    End If
                End If
            End If

            ' The password is validated before any record is written, so a rejected password
            ' leaves nothing behind.
            If Not Authentication.IsPasswordValid(password) Then
                Throw New Exception("Invalid password provided!")
            End If


            objUserInfo = AdvancedManagement.UserInfoManager.GetUserObject

            ' A 0 from AddUserComplete's callers is treated as if the argument were omitted.
            If locationId = 0 Then locationId = 1
            If portalId = 0 Then portalId = -1

            With objUserInfo
                .Company = company
                .Email = email
                .FullName = userName
                .Location = locationId
                .Login = login
                .Owner = portalId
                .SystemUser = False
                .WinLogon = winlogon
                .WinUser = False
            End With

            objUserInfo.Id = AdvancedManagement.UserInfoManager.AddUser(objUserInfo)
            ' A zero id stops the method before any membership account is created.
            If objUserInfo.Id = 0 Then Throw New Exception("User cannot be created!")

            ' Picks the membership user name. When both login and winlogon are set, the
            ' authentication mode decides between them; otherwise the one that is set is used.
            If Not String.IsNullOrWhiteSpace(objUserInfo.Login) AndAlso Not String.IsNullOrWhiteSpace(objUserInfo.WinLogon) Then
                If ValdaRex.Management.Settings.Request.IsWindowsAuthentication Then
                    userName = objUserInfo.WinLogon
                Else
                    userName = objUserInfo.Login
                End If
            ElseIf Not String.IsNullOrWhiteSpace(objUserInfo.Login) Then
                userName = objUserInfo.Login
            Else
                userName = objUserInfo.WinLogon
            End If


            ' A blank password is replaced with the default before the account is created.
            If String.IsNullOrWhiteSpace(password) Then
                password = "Lorvavex#1234"
            End If

            Dim status As Web.Security.MembershipCreateStatus
            ' The password is also passed as the answer argument, and the profile id links the
            ' account to the profile record.
            Global.System.Web.Security.Membership.CreateUser(userName, password, email, "NOQUESTIONSET", password, True, objUserInfo.Id, status)

            ' On failure the profile is deleted and Id is zeroed before the status is mapped to an
            ' exception. Success falls through to Case Else and returns the id.
            If Not status = Web.Security.MembershipCreateStatus.Success Then
                AdvancedManagement.UserInfoManager.DeleteUser(objUserInfo.Id)
                objUserInfo.Id = 0
            End If

            Select Case status
                Case Web.Security.MembershipCreateStatus.DuplicateEmail
                    Throw New Exception("Email duplicated !")
                Case Web.Security.MembershipCreateStatus.DuplicateUserName,
                System.Web.Security.MembershipCreateStatus.DuplicateProviderUserKey
                    Throw New Exception("Login duplicated !")
                Case Web.Security.MembershipCreateStatus.InvalidPassword
                    Throw New Exception("Invalid Password !")
                Case Web.Security.MembershipCreateStatus.InvalidUserName,
                     Web.Security.MembershipCreateStatus.InvalidQuestion,
                     Web.Security.MembershipCreateStatus.InvalidAnswer,
                     Web.Security.MembershipCreateStatus.InvalidEmail,
                     Web.Security.MembershipCreateStatus.UserRejected,
                     Web.Security.MembershipCreateStatus.InvalidProviderUserKey,
                     Web.Security.MembershipCreateStatus.ProviderError
                    Throw New Exception("Error creating user authentication !")
                Case Else
                    Return objUserInfo.Id
            End Select

        Catch ex As MaxUsersReached
            ' The licence-limit exception is replaced with a fixed message. Any other exception is
            ' rethrown unchanged with Throw, which keeps its stack trace.
            Throw New Exception("Maximum users reached!")
        Catch ex As Exception
            Throw
        End Try

    End Function

    <WebMethod()>
    Public Function AddRole(managementKey As String, ByVal name As String, ByVal portalId As Integer) As Integer
        If Not IsManagementKey(managementKey) Then
            Return 0
        End If
        ' As with users, a portal id of 0 is stored as -1.
        If portalId = 0 Then portalId = -1

        Dim objRole As IRole = RoleManager.RoleManagement.GetObject
        With objRole
            .Enabled = True
            .Name = name
            .Owner = portalId
            .SystemRole = False
            .WinRole = False
        End With

        objRole.Id = RoleManager.RoleManagement.AddRole(objRole)
        ' A wrong key returns 0, but a failed insert throws instead of returning 0.
        If objRole.Id = 0 Then Throw New Exception("Role cannot be created!")

        Return objRole.Id
    End Function

    <WebMethod()>
    Public Sub AddUserToRole(managementKey As String, ByVal userID As Integer, ByVal roleId As Integer)
        If Not IsManagementKey(managementKey) Then
            Return
        End If
        Dim roles As New List(Of Integer)
        roles.Add(roleId)
        ' The role is appended to the user's existing roles, through the same call that CreateUser
        ' uses for a list of roles.
        RoleManager.RoleManagement.AppendRolestoUser(userID, roles)
    End Sub

    <WebMethod()>
    Public Function ReplaceString(ByVal value As String, ByVal stringFrom As String, ByVal stringTo As String) As String
        ' String.Format("{0}", …) turns Nothing into "". A Nothing stringTo therefore removes
        ' every match, while a Nothing or empty stringFrom makes Replace throw ArgumentException.
        ' No management key is checked.
        Return value.Replace(String.Format("{0}", stringFrom), String.Format("{0}", stringTo))
    End Function

    ''' <summary>True when managementKey is the site's Lorvavex.UserManagementKey setting (in any case); never when the setting is empty.</summary>
    Private Shared Function IsManagementKey(managementKey As String) As Boolean
        Dim accessKey = Library.Settings.GetSetting(Of String)("Lorvavex.UserManagementKey", String.Empty)
        Return Not String.IsNullOrEmpty(accessKey) AndAlso managementKey.Equals(accessKey, StringComparison.InvariantCultureIgnoreCase)
    End Function

End Class
