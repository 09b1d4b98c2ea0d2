' Hooks the ASP.NET application and session lifecycle into the portal core and adds request
' performance logging. On each request BeginRequest decrypts the incoming session-ID cookie,
' stores a start time in HttpContext.Items for monitored paths, starts the portal configuration
' once per application and then hands off to PageRequest. EndRequest encrypts the outgoing session
' cookie, raises a security event for redirects to an access-denied page and, for monitored paths,
' reads the stored start time back to log the duration. The Items key "Lorvavex.PageRequestStart"
' and the monitored-extensions setting are shared by both handlers, so they must stay in step.
Imports System.Web
Imports System.Web.SessionState
Imports DrataVia.ValdaRex.PortalCore.Configuration
Imports DrataVia.ValdaRex.PortalCore
Imports DrataVia.ValdaRex.Management
Imports DrataVia.Library
Imports DrataVia.Globalization
Imports DrataVia.DataMapper
Imports DrataVia.Monitoring
Imports DrataVia.AccessManagement
Imports DrataVia.AccessManagement.AdvancedManagement
Imports System.Text
Imports DateTime = System.DateTime

Public Class Global_asax
    Inherits System.Web.HttpApplication

#Region "  Custom Events "


    ''' <summary>
    ''' Empty overridable hook that Application_Start calls, so a derived application class can add
    ''' its own startup work.
    ''' </summary>
    Protected Overridable Sub OnStart(ByVal sender As Object, ByVal e As EventArgs)
    End Sub


    Public Sub Application_EndRequest(sender As Object, e As EventArgs)


        ' HotFix --> HttpCookie If I Configured Encriptation, Set Always Encriptated Cookie To COMMERCE_MANAGER_SERVER:

        'Poner el SessionID Cookie en el Formato Codificado
        'Es necesario para DrataVia no para el servidor 

        'Put the SessionID Cookie in the Encrypted Format
        'It's necesary only for DrataVia, not for the server response

        Dim sessionIDCokieName As String = Response.Cookies.AllKeys.FirstOrDefault(Function(x) x.ToLower() = "asp.net_sessionid")
        ' The cookie is looked up by a case-insensitive name match, and only a non-blank value is
        ' encrypted, mirroring the decryption in Application_BeginRequest so the client always
        ' receives the encrypted form.
        Dim sessionCookie As HttpCookie = Response.Cookies.Get(sessionIDCokieName)
        If sessionCookie IsNot Nothing Then
            If Not String.IsNullOrWhiteSpace(sessionCookie.Value) Then
                sessionCookie.Value = Encryption.EncQueryStr(sessionCookie.Value)
            End If
        End If

        ' Redirects to an access-denied page are reported as security events with the requested
        ' URL.
        If IsAccessDeniedRedirect() Then
            DrataVia.Monitoring.Events.RaiseSecurity("ACCESSDENIED", String.Format("Access denied: {0} ", HttpContext.Current.Request.Url), "Invalid attempt to denied resource")
        End If

        ' Performance logging runs only for paths whose suffix appears in the monitored-extensions
        ' setting, the same test BeginRequest used to store the start time.
        If IsMonitoredRequest() Then
            Try
                Dim logMessage As StringBuilder = New StringBuilder()
                logMessage.AppendLine("## REQUEST PERFORMANCE ##")
                logMessage.AppendLine(String.Format("URL:{0}", Request.Url.PathAndQuery))
                logMessage.AppendLine(String.Format("Method:{0}", Request.HttpMethod))
                logMessage.AppendLine(String.Format("StatusCode:{0}", Response.StatusCode))
                logMessage.AppendLine(String.Format("ClientIP:{0}", Request.UserHostAddress))

                If UserInfoManager.CurrentUser IsNot Nothing Then
                    logMessage.AppendLine(String.Format("User:{0} [{1}]", UserInfoManager.CurrentUser.FullName, UserInfoManager.CurrentUser.Id))
                Else
                    logMessage.AppendLine("User: N/A")
                End If

                ' Without a stored start time, the event still records the end time but reports
                ' start and duration as unavailable.
                If HttpContext.Current.Items("Lorvavex.PageRequestStart") Is Nothing Then
                    logMessage.AppendLine("StartTime: N/A")
                    logMessage.AppendLine(String.Format("EndTime: {0}", Now.ToString("yyyy-MM-dd HH:mm:ss.fff")))
                    logMessage.AppendLine("Duration: N/A")
                    DrataVia.Monitoring.Events.Raise(EventTypes.Performance, "PageRequest", logMessage.ToString, EventCodes.PagePerformance, Nothing)
                Else
                    Dim startTime As DateTime = CType(HttpContext.Current.Items("Lorvavex.PageRequestStart"), DateTime)
                    logMessage.AppendLine(String.Format("StartTime: {0}", startTime.ToString("yyyy-MM-dd HH:mm:ss.fff")))
                    logMessage.AppendLine(String.Format("EndTime: {0}", Now.ToString("yyyy-MM-dd HH:mm:ss.fff")))
                    ' For example, a start of 10:00:00.000 and an end of 10:00:02.500 give 2500
                    ' ms, rounded to a whole number by CLng.
                    Dim elapsedTime As TimeSpan = Now - startTime
                    logMessage.AppendLine(String.Format("Duration: {0} ms", CLng(elapsedTime.TotalMilliseconds)))
                    DrataVia.Monitoring.Events.Raise(EventTypes.Performance, "PageRequest", logMessage.ToString, EventCodes.PagePerformance, Nothing)

                    ' The threshold is in seconds, and a missing or zero setting turns the check
                    ' off. With a threshold of 2, the 2.5 s request above raises a Warning event
                    ' in addition to the Performance event.
                    Dim threshold As Integer = DrataVia.Library.Settings.GetSetting(Of Integer)("Lorvavex.Performance.RequestTimeThreshold", 0)
                    If (threshold > 0) Then
                        If elapsedTime.TotalSeconds > threshold Then
                            DrataVia.Monitoring.Events.Raise(EventTypes.Warning, "Page Request Threshold", logMessage.ToString, EventCodes.PagePerformance, Nothing)
                        End If
                    End If
                End If
            Catch ex As Exception
                ' Any failure while building or raising the log is reported as its own event, so
                ' it does not break the response.
                DrataVia.Monitoring.Events.Raise(EventTypes.Failure, "Performance Monitor", ex.ToString, EventCodes.PerformanceMonitorError, Nothing)
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Returns True for a request whose path contains ".aspx" and not ".ashx" and whose response
    ''' redirects to a location containing "accessdenied.htm" or "accessdenied.aspx". A missing
    ''' context, request or URL, a blank redirect, or any exception gives False.
    ''' </summary>
    Private Function IsAccessDeniedRedirect() As Boolean
        Try
            If String.IsNullOrWhiteSpace(HttpContext.Current?.Request?.Url?.AbsolutePath) Then Return False
            If Not HttpContext.Current.Request.Url.AbsolutePath.ToLower.Contains(".aspx") OrElse
                    HttpContext.Current.Request.Url.AbsolutePath.ToLower.Contains(".ashx") Then Return False
            If String.IsNullOrWhiteSpace(HttpContext.Current.Response.RedirectLocation) Then Return False
            Return HttpContext.Current.Response.RedirectLocation.ToLower().Contains("accessdenied.htm") OrElse HttpContext.Current.Response.RedirectLocation.ToLower().Contains("accessdenied.aspx")
        Catch ex As Exception
            Return False
        End Try
    End Function

#End Region

    Public Sub Application_Start(ByVal sender As Object, ByVal e As EventArgs)
        OnStart(sender, e)
    End Sub

    Public Sub Application_BeginRequest(ByVal sender As Object, ByVal e As EventArgs)

        ' HotFix: Tratamiento de cookie ASP.NET_SESSIONID
        'Poner el SessionID Cookie en el Formato Desecodificado
        'Necesario De Lo Contrario Hay Que Modificar El Algoritmo En Libreria
        'Codificado: Security.submit_frm
        'HotFix: SessionID Cookie Management
        'Put the SessionID Cookie in the Decrypted Format
        'It's necessary, unless you modify an existing Library Function


        Dim sessionIDCokieName As String = Request.Cookies.AllKeys.FirstOrDefault(Function(x) x.ToLower() = "asp.net_sessionid")
        Dim sessionCookie As HttpCookie = Request.Cookies.Get(sessionIDCokieName)
        If sessionCookie IsNot Nothing Then
            If Not String.IsNullOrWhiteSpace(sessionCookie.Value) Then
                ' A 24-character value is taken to be a plain ASP.NET session ID and is left as
                ' is, and any other length is decrypted before session state reads it.
                If sessionCookie.Value.Length <> 24 Then
                    sessionCookie.Value = Encryption.DecQueryStr(sessionCookie.Value)
                End If
            End If
        End If

        ' Stores the start time that Application_EndRequest reads back, and overwrites a value
        ' already present.
        If IsMonitoredRequest() Then
            If HttpContext.Current.Items.Contains("Lorvavex.PageRequestStart") Then
                HttpContext.Current.Items("Lorvavex.PageRequestStart") = Now
            Else
                HttpContext.Current.Items.Add("Lorvavex.PageRequestStart", Now)
            End If
        End If

        ' Double-checked lock, so Application.Start runs only once even when several first
        ' requests arrive together.
        If HttpContext.Current.Application("WFAppStarted") Is Nothing Then
            HttpContext.Current.Application.Lock()
            If HttpContext.Current.Application("WFAppStarted") Is Nothing Then
                PortalCore.Configuration.Application.Start()
            End If
            HttpContext.Current.Application.Add("WFAppStarted", True)
            HttpContext.Current.Application.UnLock()
        End If

        ' Runs on every request, after the one-time application start above.
        PortalCore.Configuration.PageRequest.BeginRequest()

    End Sub

    ''' <summary>
    ''' The setting is a semicolon-separated list of path suffixes that is matched without regard to
    ''' case. With ".aspx;.ashx", "/Home/Default.ASPX" matches; blank entries are skipped and an
    ''' empty setting matches nothing.
    ''' </summary>
    Private Function IsMonitoredRequest() As Boolean

        Dim monitoredExtentions = DrataVia.Library.Settings.GetSetting(Of String)("Lorvavex.Performance.MonitoredExtentions", String.Empty)
        If String.IsNullOrWhiteSpace(monitoredExtentions) Then Return False

        For Each mExt As String In monitoredExtentions.Split(";"c)
            If String.IsNullOrWhiteSpace(mExt) Then Continue For
            If Request.Url.AbsolutePath.ToLower.EndsWith(mExt.ToLower) Then
                Return True
            End If
        Next

        Return False

    End Function

    Public Sub Application_AuthenticateRequest(ByVal sender As Object, ByVal e As EventArgs)
        PortalCore.Configuration.PageAuthentication.Authenticate()
    End Sub

    Public Sub Application_Error(ByVal sender As Object, ByVal e As EventArgs)
        PortalCore.Configuration.[Error].LogErrorMessage()
    End Sub

    Public Sub Session_Start(ByVal sender As Object, ByVal e As EventArgs)
        ' Each new session refreshes the authentication state through the portal core.
        PortalCore.Configuration.PageAuthentication.UpdateAuthentication()
    End Sub

    Public Sub Session_End(ByVal sender As Object, ByVal e As EventArgs)

    End Sub

    Public Sub Application_End(ByVal sender As Object, ByVal e As EventArgs)

    End Sub

    ''' <summary>
    ''' Bound to PreSendRequestHeaders, so the portal core can adjust the response just before
    ''' headers go out.
    ''' </summary>
    Protected Overridable Sub OnPreSendRequestHeaders(sender As Object, e As EventArgs) Handles Me.PreSendRequestHeaders
        PortalCore.Configuration.PageRequest.OnPreSendRequestHeaders(Response, Request)
    End Sub

    Public Overrides Function GetVaryByCustomString(ByVal context As HttpContext, ByVal custom As String) As String
        ' Output cache varies by the custom string and the user's Id; anonymous users and Id 0 or
        ' less share the empty key.
        If DrataVia.ValdaRex.Management.Settings.CurrentUser IsNot Nothing AndAlso DrataVia.ValdaRex.Management.Settings.CurrentUser.Id > 0 Then
            Return custom & "_" & DrataVia.ValdaRex.Management.Settings.CurrentUser.Id.ToString()
        Else
            Return ""
        End If
    End Function

End Class
