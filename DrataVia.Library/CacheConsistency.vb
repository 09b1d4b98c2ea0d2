' Keeps cached data consistent across a server farm. The module sends key or pattern clears as
' HTTP GET requests to each configured server, and the handler on each receiving server decodes
' the query and clears its local cache. Each broadcast reads the server list from settings and
' calls CallSyncURL once per non-blank entry, one at a time. CallSyncURL raises failures as error
' events instead of throwing them, so one unreachable server does not stop the loop. The handler
' always replies with the same acknowledgement, whether or not a method matched.
Imports System.Security.Cryptography.X509Certificates
Imports System.Net
Imports System.Net.Security
Imports System.Web

Imports DrataVia.Monitoring

Module CacheConsistency

#Region " Member Variables "

    Private _serviceName As String
    Private _proxyAssembly As Reflection.Assembly
    Private _Methods As List(Of String)

#End Region

#Region " Public Methods "

    ''' <summary>
    ''' Servers are called one after another, each with a one-second timeout, so a broadcast can
    ''' take about one second for each slow server.
    ''' </summary>
    Friend Sub BroadcastClearKey(ByVal cacheKey As String)
        Dim cacheServers As List(Of String) = GetServersInFarm()

        If Not cacheServers Is Nothing AndAlso cacheServers.Count <> 0 Then
            For i = 0 To cacheServers.Count - 1
                If Not String.IsNullOrWhiteSpace(cacheServers(i)) Then
                    CallSyncURL(cacheServers(i), "ClearKey", cacheKey)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' A blank pattern reaches the receiver as CLEARALL, which the handler treats as a request to
    ''' clear everything.
    ''' </summary>
    Friend Sub BroadcastClearPattern(ByVal cacheKey As String)
        Dim cacheServers As List(Of String) = GetServersInFarm()

        If Not cacheServers Is Nothing AndAlso cacheServers.Count <> 0 Then
            For i = 0 To cacheServers.Count - 1
                If Not String.IsNullOrWhiteSpace(cacheServers(i)) Then
                    CallSyncURL(cacheServers(i), "ClearPattern", cacheKey)
                End If
            Next
        End If
    End Sub

#End Region

#Region " Internal Methods "

    ''' <summary>
    ''' Returns Nothing when the setting is blank, which is why both broadcast methods check for
    ''' Nothing before they check the count.
    ''' </summary>
    Private Function GetServersInFarm() As List(Of String)
        Dim tempList As String
        Dim returnList As List(Of String)

        tempList = Settings.GetSetting(Of String)("WFFramework.Cache.ServersInFarm", String.Empty)
        If String.IsNullOrWhiteSpace(tempList) Then
            Return Nothing
        Else
            returnList = New List(Of String)
            ' Split with no arguments splits on whitespace, so "web1 web2" gives two entries.
            ' Repeated spaces give empty entries, which the callers skip.
            returnList.AddRange(tempList.Split)
            Return returnList
        End If

    End Function

    Private Sub CallSyncURL(ByVal serverName As String, ByVal methodName As String, ByVal methodArgument As String)
        Dim requestURI As Uri = Nothing

        Try

            If Not serverName.ToLower.StartsWith("http") Then
                serverName = "http://" & serverName
            End If
            If Not serverName.EndsWith("/") Then
                serverName &= "/"
            End If
            ' The receiver treats CLEARALL as a request to clear its whole cache.
            If String.IsNullOrWhiteSpace(methodArgument) Then
                methodArgument = "CLEARALL"
            End If

            serverName &= String.Format("wfsynccache.axd?methodname={0}&methodparam={1}", EncQueryStr(methodName), EncQueryStr(methodArgument))

            ' This sets a process-wide callback on every call. The callback accepts a certificate
            ' only when there are no SSL policy errors.
            ServicePointManager.ServerCertificateValidationCallback = AddressOf SSLResult

            requestURI = New Uri(serverName)
            Dim request = WebRequest.Create(requestURI)
            request.Timeout = 1000
            ' The response body is never read. The Using blocks only open and dispose the response
            ' and its stream.
            Using response = request.GetResponse()
                Using stream = response.GetResponseStream()
                End Using
            End Using

        Catch ex As Exception

            ' requestURI is still Nothing if the failure happened before the Uri was built, for
            ' example when the server name could not be parsed.
            If Not requestURI Is Nothing Then
                Events.Raise(EventTypes.Error, $"Library.CacheConsistency.CallSyncURL ({requestURI.ToString()})", ex.ToString, EventCodes.Framework, Nothing)
            Else
                Events.Raise(EventTypes.Error, "Library.CacheConsistency.CallSyncURL (UNDEFINEDURI)", ex.ToString, EventCodes.Framework, Nothing)
            End If
        End Try

    End Sub

    Private Function SSLResult(ByVal sender As Object, ByVal c As X509Certificate, ByVal chain As X509Chain, ByVal sslPolicyErrors As SslPolicyErrors) As Boolean
        Return sslPolicyErrors = SslPolicyErrors.None
    End Function

#End Region

End Module

Public Class CacheConsistencyHandler
    Implements IHttpHandler

#Region " IHttpHandler "

    Public Sub ProcessRequest(context As HttpContext) Implements IHttpHandler.ProcessRequest
        ' Get the HttpRequest and HttpResponse objects.
        Dim request As System.Web.HttpRequest = context.Request
        Dim response As HttpResponse = context.Response
        Dim app As HttpApplication = context.ApplicationInstance

        If Not String.IsNullOrWhiteSpace(request("methodname")) AndAlso
            Not String.IsNullOrWhiteSpace(request("methodname")) Then

            'There are two ways the method could be called.  One is requesting a full clear of
            ' the entire cache on that server.  The other would be to request a pattern match and
            ' and then clear it.  However, it is possible they want to clear everything matching
            ' pattern CLEARALL, so set up a special case to handle clearing all.

            Dim methodName As String = DecQueryStr(request("methodname"))
            Dim methodParam As String = DecQueryStr(request("methodparam"))

            'Select the method
            If methodName.ToLower = "clearkey" Then
                CacheManagement.RemoveFromCacheInternal(methodParam)

            ElseIf methodName.ToLower = "clearpattern" Then
                ' The comparison ignores case, and CLEARALL is passed on as an empty pattern.
                If methodParam.ToLower = "clearall" Then
                    CacheManagement.ClearAllCacheInternal(String.Empty)
                Else
                    CacheManagement.ClearAllCacheInternal(methodParam)
                End If

            End If

        End If

        'Return an ACK because the server calling the method cares
        ' that the request of the remote server returns quick to avoid
        ' issues with very slow servers.
        response.Cache.SetExpires(Now.AddMinutes(-1))
        ' The past expiry and NoCache stop any proxy from serving a stored acknowledgement in
        ' place of a real clear.
        response.Cache.SetCacheability(HttpCacheability.NoCache)
        response.Cache.SetValidUntilExpires(False)
        response.ContentType = "text/html"
        response.Write("CACHESYNC:OK")

        response.OutputStream.Flush()
        app.Response.StatusCode = 200
        ' CompleteRequest skips the rest of the ASP.NET pipeline, and End then stops any further
        ' output.
        app.CompleteRequest()
        response.End()
    End Sub

    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            ' Returning True lets ASP.NET reuse one instance, which works because ProcessRequest
            ' keeps no per-request state in fields.
            Return True
        End Get
    End Property

#End Region

End Class
