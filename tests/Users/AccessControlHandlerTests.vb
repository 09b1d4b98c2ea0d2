Imports System.IO
Imports System.Security.Principal
Imports System.Text
Imports System.Threading
Imports System.Web
Imports System.Web.Hosting
Imports DrataVia.Objects.Interfaces
Imports Xunit

''' <summary>
''' AccessControlHandler.axd answers the role, role group and user pickers. Each request goes through
''' Mono's own ASP.NET pipeline (HttpRuntime.ProcessRequest), which gives the handler the application
''' instance it completes and ends the request with.
''' </summary>
Public Class AccessControlHandlerTests
    Inherits UsersTest

    ''' <summary>
    ''' Stands in for the site's web.config (the line AccessControlHandler.axd -> the handler) and for
    ''' the sign-in: the request's user is the one the test names.
    ''' </summary>
    Public Class SiteModule
        Implements IHttpModule

        Public Shared UserName As String

        Public Sub Init(app As HttpApplication) Implements IHttpModule.Init
            Dim ours = Function() app.Request.FilePath.EndsWith("/AccessControlHandler.axd")
            AddHandler app.AuthenticateRequest,
                Sub()
                    If ours() Then app.Context.User = New GenericPrincipal(New GenericIdentity(UserName), New String() {})
                End Sub
            AddHandler app.PostResolveRequestCache,
                Sub()
                    If Not ours() Then Return
                    app.Context.RemapHandler(New DrataVia.ServerControls.AccessControlHandler())
                End Sub
        End Sub

        Public Sub Dispose() Implements IHttpModule.Dispose
        End Sub
    End Class

    ''' <summary>A POST to the handler as the picker sends it: the method in the path, the context in the body.</summary>
    Private Class PickerRequest
        Inherits SimpleWorkerRequest

        Private ReadOnly _pathInfo As String
        Private ReadOnly _body As Byte()
        Public ReadOnly Done As New ManualResetEvent(False)

        Public Sub New(pathInfo As String, body As String, output As TextWriter)
            MyBase.New("/", AppDomain.CurrentDomain.BaseDirectory, "AccessControlHandler.axd", "", output)
            _pathInfo = pathInfo
            _body = Encoding.UTF8.GetBytes(body)
        End Sub

        Public Overrides Function GetPathInfo() As String
            Return _pathInfo
        End Function

        Public Overrides Function GetHttpVerbName() As String
            Return "POST"
        End Function

        Public Overrides Function GetKnownRequestHeader(index As Integer) As String
            If index = HeaderContentLength Then Return _body.Length.ToString()
            If index = HeaderContentType Then Return "application/json; charset=utf-8"
            Return MyBase.GetKnownRequestHeader(index)
        End Function

        Public Overrides Function GetPreloadedEntityBody() As Byte()
            Return _body
        End Function

        Public Overrides Function IsEntireEntityBodyIsPreloaded() As Boolean
            Return True
        End Function

        ' Outside a hosted application domain the base maps nothing.
        Public Overrides Function MapPath(virtualPath As String) As String
            Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, virtualPath.TrimStart("/"c))
        End Function

        Public Overrides Sub EndOfRequest()
            MyBase.EndOfRequest()
            Done.Set()
        End Sub
    End Class

    Private Shared ReadOnly ModuleRegistered As New Lazy(Of Boolean)(
        Function()
            HttpApplication.RegisterModule(GetType(SiteModule))
            Return True
        End Function)

    ''' <summary>Runs one request through the pipeline and returns the JSON written.</summary>
    Private Shared Function Ask(userName As String, pathInfo As String, text As String) As String
        Dim unused = ModuleRegistered.Value
        SiteModule.UserName = userName
        Dim output As New StringWriter()
        Dim request As New PickerRequest(pathInfo, "{""context"":{""NumberOfItems"":0,""Text"":""" & text & """}}", output)
        SiteHost.OnAThreadOfItsOwn(Sub() HttpRuntime.ProcessRequest(request))
        Assert.True(request.Done.WaitOne(30000))
        Return output.ToString()
    End Function

    <Fact>
    Public Sub WithoutALicenceTheRoleCheckRefusesASignedInUser()
        Dim login As String = NewLogin("acn")
        CreateUser(login, "Secret#123")
        Dim prefix As String = NewLogin("Acn")
        NewRole(prefix)

        ' The default role list ("-7;-4;-5;-3;-2;-1") holds -2, registered users, but the portal's
        ' provider grants nothing while the licence is not valid: an empty answer.
        NewRequest()
        Assert.True(DrataVia.AccessManagement.Security.IsUserInRoles(login, "-2"))
        Assert.NotEqual(SELVILOR.License.Constantes.LicenseStatusValues.Valid, SELVILOR.License.Manager.GetLicenseInfo().Status)
        Assert.Equal(String.Empty, Ask(login, "/GetRoles/0/False/True/null/null", prefix))
    End Sub

End Class
