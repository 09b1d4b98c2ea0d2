Imports System.IO
Imports System.Web
Imports System.Web.Security
Imports DrataVia.AccessManagement.RoleManager
Imports DrataVia.Objects.Interfaces
Imports Xunit

''' <summary>
''' What the tests under Users share: requests made the way the site makes them, new logins, users
''' created through Membership. Each test ends outside any request.
''' </summary>
Public MustInherit Class UsersTest
    Implements IDisposable

    ''' <summary>
    ''' Outside a web host, Mono's System.Web reads the configuration for a request only when the
    ''' application's virtual and physical paths are known, as they are in the site.
    ''' </summary>
    Shared Sub New()
        If AppDomain.CurrentDomain.GetData(".appVPath") Is Nothing Then
            AppDomain.CurrentDomain.SetData(".appVPath", "/")
            AppDomain.CurrentDomain.SetData(".appPath", AppDomain.CurrentDomain.BaseDirectory)
        End If
    End Sub

    Private Shared ReadOnly _undo As New List(Of Action)

    ''' <summary>Sets an application setting, as web.config would, until RestoreSettings (the settings read within a request and outside one differ).</summary>
    Protected Shared Sub Setting(key As String, value As String)
        Dim settings = System.Configuration.ConfigurationManager.AppSettings
        Dim old As String = settings(key)
        GetType(Specialized.NameObjectCollectionBase).GetProperty("IsReadOnly", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).SetValue(settings, False)
        settings.Set(key, value)
        _undo.Add(Sub() If old Is Nothing Then settings.Remove(key) Else settings.Set(key, old))
    End Sub

    Protected Shared Sub RestoreSettings()
        For Each undo In _undo.AsEnumerable().Reverse()
            undo()
        Next
        _undo.Clear()
    End Sub

    Private licence As Licence

    ''' <summary>The test begins behind the program's licence check, by its own call: a licence in force with the features until it ends.</summary>
    Protected Sub Licensed(ParamArray features As String())
        licence = Licence.Grant(features)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If licence IsNot Nothing Then licence.Dispose()
        HttpContext.Current = Nothing
    End Sub

    ''' <summary>Each call stands for a new request (ValidateUser remembers its answer per request).</summary>
    Protected Shared Sub NewRequest(Optional userName As String = Nothing)
        HttpContext.Current = New HttpContext(New HttpRequest("", "http://localhost/", ""), New HttpResponse(New StringWriter()))
        If userName IsNot Nothing Then
            HttpContext.Current.User = New System.Security.Principal.GenericPrincipal(New System.Security.Principal.GenericIdentity(userName), New String() {})
        End If
    End Sub

    ''' <summary>
    ''' A request with the application's path, as the site's pages have it, signed in as a new user whose login
    ''' starts with prefix; returns the user's id.
    ''' </summary>
    Protected Shared Function SignInNewUser(prefix As String) As Integer
        Dim login As String = NewLogin(prefix)
        CreateUser(login, "Secret#123")
        HttpContext.Current = New HttpContext(New System.Web.Hosting.SimpleWorkerRequest("default.aspx", "", New StringWriter()))
        HttpContext.Current.User = New System.Security.Principal.GenericPrincipal(New System.Security.Principal.GenericIdentity(login), New String() {})
        Return DrataVia.AccessManagement.AdvancedManagement.UserInfoManager.CurrentUser.Id
    End Function

    ''' <summary>A new user whose login starts with prefix, in the site's administrators' role (-1) as the site's administrator puts one there; returns the login.</summary>
    Friend Shared Function NewAdministrator(prefix As String, Optional ByRef userId As Integer = 0) As String
        Dim login As String = NewLogin(prefix)
        userId = CInt(CreateUser(login, "Secret#123").ProviderUserKey)
        RoleManagement.AppendUsersToRole(-1, New List(Of Integer) From {userId})
        Return login
    End Function

    Protected Shared Function NewLogin(prefix As String) As String
        Return prefix & Guid.NewGuid().ToString("N").Substring(0, 10)
    End Function

    Protected Shared Function CreateUser(login As String, password As String) As MembershipUser
        NewRequest()
        Dim status As MembershipCreateStatus
        Dim user As MembershipUser = Membership.CreateUser(login, password, login & "@example.test", "NOQUESTIONSET", "answer1", True, Nothing, status)
        Assert.Equal(MembershipCreateStatus.Success, status)
        Return user
    End Function

    Protected Shared Function NewRole(name As String) As IRole
        Dim role As IRole = RoleManagement.GetObject()
        role.Name = name
        role.Enabled = True
        role.Owner = 0
        role.Id = RoleManagement.AddRole(role)
        Return role
    End Function

    Protected Shared Function NewRoleGroup(name As String, roleIds As List(Of Integer)) As IRoleGroup
        Dim group As IRoleGroup = RoleGroupManagement.GetObject()
        group.Name = name
        group.Enabled = True
        group.Owner = 0
        group.Id = RoleGroupManagement.AddRoleGroup(group)
        RoleGroupManagement.AppendRolesToRoleGroup(group.Id, roleIds)
        Return group
    End Function

End Class
