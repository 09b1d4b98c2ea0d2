Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Security.Principal
Imports System.Text
Imports System.Threading
Imports System.Web
Imports System.Web.Http.Controllers
Imports System.Web.Http.Filters
Imports System.Web.Security

''' <summary>
''' Lets an API controller or action run only for a user authenticated in one of the allowed ways:
''' Web (the user signed in on the site), Basic (user name and password in the Authorization
''' header, checked by the membership provider) or Token (the JWT of the login API, sent as
''' "Authorization: Bearer ..."). None lets everyone in; without an argument any of the three
''' ways is accepted. A Basic or Token user becomes the request's user, so
''' UserInfoManager.CurrentUser finds it. Any other request is answered 401, with a Basic challenge
''' (WWW-Authenticate) only where the filter names Basic: the no-argument form guards what a page's
''' own links ask for (the theme, the workflow's services), where a browser is never made to ask for
''' a login.
''' </summary>
<AttributeUsage(AttributeTargets.Class Or AttributeTargets.Method, AllowMultiple:=False, Inherited:=True)>
Public Class ApiAuthenticationFilterAttribute
    Inherits AuthorizationFilterAttribute

    Public Sub New()
        Me.New(ApiAuthenticationType.Web Or ApiAuthenticationType.Basic Or ApiAuthenticationType.Token)
        Challenge = False
    End Sub

    Public Sub New(authenticationType As ApiAuthenticationType)
        Me.AuthenticationType = authenticationType
    End Sub

    Public ReadOnly Property AuthenticationType As ApiAuthenticationType

    Private ReadOnly Challenge As Boolean = True

    Public Overrides Sub OnAuthorization(actionContext As HttpActionContext)
        If AuthenticationType = ApiAuthenticationType.None Then Return

        Dim context As HttpContext = HttpContext.Current
        If AuthenticationType.HasFlag(ApiAuthenticationType.Web) AndAlso context IsNot Nothing AndAlso
           context.User IsNot Nothing AndAlso context.User.Identity.IsAuthenticated Then
            Return
        End If

        Dim header As AuthenticationHeaderValue = actionContext.Request.Headers.Authorization
        If header IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(header.Parameter) Then
            Try
                If AuthenticationType.HasFlag(ApiAuthenticationType.Basic) AndAlso header.Scheme.Equals("Basic", StringComparison.OrdinalIgnoreCase) Then
                    ' "user:password" in base64; the password may itself hold ":".
                    Dim credentials As String = Encoding.UTF8.GetString(Convert.FromBase64String(header.Parameter))
                    Dim separator As Integer = credentials.IndexOf(":"c)
                    If separator > 0 AndAlso Membership.ValidateUser(credentials.Substring(0, separator), credentials.Substring(separator + 1)) Then
                        SetUser(context, credentials.Substring(0, separator), "Basic")
                        Return
                    End If
                ElseIf AuthenticationType.HasFlag(ApiAuthenticationType.Token) AndAlso header.Scheme.Equals("Bearer", StringComparison.OrdinalIgnoreCase) Then
                    ' The JWT that the login API issues; its unique_name claim is the user's login.
                    If Lorvavex.AccessManagement.JWTToken.ValidateCurrentToken(header.Parameter) Then
                        SetUser(context, Lorvavex.AccessManagement.JWTToken.GetClaim(header.Parameter, "unique_name"), "Token")
                        Return
                    End If
                End If
            Catch ex As Exception
                ' A malformed header or ticket is refused like a wrong one.
            End Try
        End If

        actionContext.Response = actionContext.Request.CreateResponse(HttpStatusCode.Unauthorized, "Authentication Failed!")
        If Challenge AndAlso AuthenticationType.HasFlag(ApiAuthenticationType.Basic) Then
            actionContext.Response.Headers.WwwAuthenticate.Add(New AuthenticationHeaderValue("Basic"))
        End If
    End Sub

    Private Shared Sub SetUser(context As HttpContext, userName As String, authenticationType As String)
        Dim principal As New GenericPrincipal(New GenericIdentity(userName, authenticationType), New String() {})
        Thread.CurrentPrincipal = principal
        If context IsNot Nothing Then context.User = principal
    End Sub

End Class
