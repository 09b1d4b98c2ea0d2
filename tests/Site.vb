Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Web.Compilation
Imports System.Web.Hosting
Imports System.Web.Security
Imports System.Web.SessionState

''' <summary>
''' The site (web/) as ASP.NET hosts it: an application over web/ in a domain of its own (ApplicationHost), so that
''' ASP.NET compiles each page and control from its markup with the assemblies of web/bin and web.config. The
''' application starts as the site's does, on a first request through HttpRuntime. A page then runs as its
''' handler, compiled from its virtual path, with a signed-in user and a session. A page ends at its
''' Response.Redirect, as on the site, and the redirect (Location) is the answer: the only check a test begins behind
''' is the licence, by its own call (Licence.Grant). A portal page's address (site/area/page.ashx), or a page opened
''' with a PAGEID, goes through the application's BeginRequest first, as in the pipeline: its licence check answers as
''' it does, and it rewrites the address to the page's template. test.sh puts this assembly on MONO_PATH, so that
''' the site's domain finds this class.
''' </summary>
Public Class SiteHost
    Inherits MarshalByRefObject

    Private Shared _current As SiteHost
    Private ReadOnly sessions As New Dictionary(Of String, SessionStateItemCollection)

    ''' <summary>The one site of the test run, started on first use.</summary>
    Public Shared ReadOnly Property Current As SiteHost
        Get
            If _current Is Nothing Then
                _current = CType(ApplicationHost.CreateApplicationHost(GetType(SiteHost), "/", WebFolder), SiteHost)
                _current.Start()
            End If
            Return _current
        End Get
    End Property

    ''' <summary>A second site, over another folder (e.g. a copy of web/ with a web.config of its own), started as the first.</summary>
    Public Shared Function Over(folder As String) As SiteHost
        Dim site As SiteHost = CType(ApplicationHost.CreateApplicationHost(GetType(SiteHost), "/", folder), SiteHost)
        site.Start()
        Return site
    End Function

    ''' <summary>
    ''' A copy of web/ (its bin linked) in the temp folder under the name given, made anew, whose web.config is the
    ''' site's, in setup mode if asked, with its connections on the database given.
    ''' </summary>
    Public Shared Function CopyOfWeb(name As String, setupMode As Boolean, database As String) As String
        Dim copy As String = Path.Combine(Path.GetTempPath(), name)
        If Directory.Exists(copy) Then Run("rm", "-rf", copy)
        Directory.CreateDirectory(copy)
        For Each entry In Directory.GetFileSystemEntries(WebFolder)
            If Path.GetFileName(entry) = "bin" Then Run("ln", "-s", entry, copy) Else Run("cp", "-a", entry, copy)
        Next
        WriteConfig(copy, setupMode, database)
        Return copy
    End Function

    ''' <summary>The copy's web.config: the site's, in setup mode if asked, with its connections on the database given.</summary>
    Public Shared Sub WriteConfig(copy As String, setupMode As Boolean, database As String)
        Dim config As String = File.ReadAllText(Path.Combine(WebFolder, "web.config")).Replace("Database=dratavia;", "Database=" & database & ";")
        If setupMode Then config = config.Replace("<appSettings>", "<appSettings><add key=""ValdaRex.SetupMode"" value=""true"" />")
        File.WriteAllText(Path.Combine(copy, "web.config"), config)
    End Sub

    ''' <summary>The site's folder, web/.</summary>
    Public Shared ReadOnly Property WebFolder As String
        Get
            Return Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "web"))
        End Get
    End Property

    Private Shared Sub Run(command As String, ParamArray args As String())
        Process.Start(New ProcessStartInfo(command, String.Join(" ", args.Select(Function(a) """" & a & """"))) With {.UseShellExecute = False}).WaitForExit()
    End Sub

    ''' <summary>The local port on which Listen serves this site (0: none).</summary>
    Private Shared port As Integer

    ''' <summary>
    ''' Serves the site over HTTP on a free local port, each request through ASP.NET's whole pipeline as the web
    ''' server hands it on (the licence check included), for the requests the site makes to its own address; the
    ''' Browser's requests then carry that port. Returns the port.
    ''' </summary>
    Public Function Listen() As Integer
        If port <> 0 Then Return port
        Dim free As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        free.Start()
        port = CType(free.LocalEndpoint, Net.IPEndPoint).Port
        free.Stop()
        Dim listener As New Net.HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        ' (the site's own address, as its pages' requests give it: Request.Url's host is the worker request's server name)
        listener.Prefixes.Add("http://localhost:" & port & "/")
        listener.Start()
        Dim serve As New Threading.Thread(Sub()
                                              Do
                                                  HttpRuntime.ProcessRequest(New ListenedRequest(listener.GetContext()))
                                              Loop
                                          End Sub) With {.IsBackground = True}
        serve.Start()
        Return port
    End Function

    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing
    End Function

    Private Sub Start()
        Dim request As New SiteRequest("maintenance.htm", "", Nothing, New StringWriter())
        OnAThreadOfItsOwn(Sub() HttpRuntime.ProcessRequest(request))
        request.Done.WaitOne(TimeSpan.FromMinutes(2))
    End Sub

    ''' <summary>
    ''' Runs a request through Mono's pipeline on a thread of its own, which ends with it: the pipeline's timer of the
    ''' request aborts the thread that ran it once the request's time is up, and the tests run on the runner's thread.
    ''' </summary>
    Public Shared Sub OnAThreadOfItsOwn(run As Action)
        Dim runner As New Threading.Thread(Sub() run()) With {.IsBackground = True}
        runner.Start()
        runner.Join()
    End Sub

    ''' <summary>
    ''' Calls a shared method of the site's code in the site's domain, as the site's own setup does (e.g. the module
    ''' import that loads a module's control); gives back the arguments, ByRef ones as the method left them.
    ''' </summary>
    Public Function [Call](typeName As String, method As String, ParamArray args As Object()) As Object()
        HttpContext.Current = New HttpContext(New SiteRequest("default.aspx", "", Nothing, New StringWriter()))
        Try
            Type.GetType(typeName, True).GetMethod(method).Invoke(Nothing, args)
        Finally
            HttpContext.Current = Nothing
        End Try
        Return args
    End Function

    ''' <summary>Hands the site's licence manager a licence in force with the features (Licence.Grant).</summary>
    Public Sub GrantLicence(features As String())
        Licence.HandIn(features)
    End Sub

    ''' <summary>The licence the site's manager holds, for a failure's message: its status, its features and the copies of its assembly.</summary>
    Public Function LicenceState() As String
        Dim info = SELVILOR.License.Manager.GetLicenseInfo()
        Return $"licence {info.Status}, {If(info.Features Is Nothing, 0, info.Features.Count)} features, {AppDomain.CurrentDomain.GetAssemblies().Count(Function(a) a.GetName().Name = GetType(SELVILOR.License.Manager).Assembly.GetName().Name)} copies"
    End Function

    ''' <summary>The site's licence manager forgets the licence handed in.</summary>
    Public Sub ResetLicence()
        SELVILOR.License.Manager.ResetLicense()
    End Sub

    ''' <summary>Runs the page (or handler) at path with the query and, for a post, the form; returns what it answered.</summary>
    Public Function Run(path As String, query As String, form As String, login As String, sessionId As String, Optional contentType As String = Nothing, Optional referer As String = Nothing) As SiteAnswer
        Dim output As New StringWriter()
        Dim context As New HttpContext(New SiteRequest(path, query, form, output, contentType) With {.Referer = referer})
        context.ApplicationInstance = CType(Activator.CreateInstance(BuildManager.GetGlobalAsaxType()), HttpApplication)
        ' the application's own events of the request (PreSendRequestHeaders) read its context, as the pipeline sets it
        GetType(HttpApplication).GetField("context", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).SetValue(context.ApplicationInstance, context)
        If login IsNot Nothing Then
            context.User = New System.Security.Principal.GenericPrincipal(New FormsIdentity(New FormsAuthenticationTicket(login, False, 30)), New String() {})
        End If
        If Not sessions.ContainsKey(sessionId) Then sessions(sessionId) = New SessionStateItemCollection()
        SessionStateUtility.AddHttpSessionStateToContext(context, New HttpSessionStateContainer(sessionId, sessions(sessionId), New HttpStaticObjectsCollection(), 20, False, HttpCookieMode.UseCookies, SessionStateMode.InProc, False))
        Dim answer As New SiteAnswer()
        HttpContext.Current = context
        ' Response.End (a Response.Redirect's) ends the request, as in the pipeline, which marks its handler's run so
        GetType(HttpContext).GetMethod("BeginTimeoutPossible", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(context, Nothing)
        ' the request's culture, as the pipeline sets it from web.config's globalization
        Dim globalization = CType(System.Web.Configuration.WebConfigurationManager.GetSection("system.web/globalization"), System.Web.Configuration.GlobalizationSection)
        Dim culture = Threading.Thread.CurrentThread.CurrentCulture, uiCulture = Threading.Thread.CurrentThread.CurrentUICulture
        If globalization.Culture <> "" Then Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo(globalization.Culture)
        If globalization.UICulture <> "" Then Threading.Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo(globalization.UICulture)
        Try
            ' the handler of the request, as the pipeline maps it: a route's, a page's, or web.config's for the path
            context.Handler = RoutedHandler(context)
            Dim handlers = CType(Configuration.WebConfigurationManager.GetSection("system.web/httpHandlers", "/" & path), Configuration.HttpHandlersSection)
            Dim entry = handlers.Handlers.Cast(Of Configuration.HttpHandlerAction)().FirstOrDefault(Function(h) h.Path.Equals(IO.Path.GetFileName(path), StringComparison.OrdinalIgnoreCase))
            Dim portalPage As Boolean = Not HostingEnvironment.VirtualPathProvider.FileExists("~/" & path)
            If context.Handler Is Nothing AndAlso entry Is Nothing AndAlso (portalPage OrElse context.Request.QueryString("PAGEID") IsNot Nothing) Then
                ' a portal page's address (site/area/page.ashx), or a page opened from a portal page (its PAGEID): the
                ' application's BeginRequest, whose licence check answers as it does, sets the current page and rewrites
                ' a portal page's address to its template before the pipeline maps the handler
                CallByName(context.ApplicationInstance, "Application_BeginRequest", CallType.Method, context.ApplicationInstance, EventArgs.Empty)
                If portalPage Then path = context.Request.FilePath.TrimStart("/"c)
            End If
            If context.Handler Is Nothing AndAlso entry Is Nothing Then
                context.Handler = CType(BuildManager.CreateInstanceFromVirtualPath("~/" & path, GetType(IHttpHandler)), IHttpHandler)
            ElseIf context.Handler Is Nothing Then
                context.Handler = CType(Activator.CreateInstance(Type.GetType(entry.Type, True)), IHttpHandler)
            End If
            If TypeOf context.Handler Is IHttpAsyncHandler Then
                Dim async As IHttpAsyncHandler = CType(context.Handler, IHttpAsyncHandler)
                async.EndProcessRequest(async.BeginProcessRequest(context, Nothing, Nothing))
            Else
                context.Handler.ProcessRequest(context)
            End If
        Catch ex As Threading.ThreadAbortException
            Threading.Thread.ResetAbort()
        Catch ex As Exception
            answer.Error = ex.ToString()
        Finally
            If answer.Error Is Nothing Then context.Response.Flush()
            HttpContext.Current = Nothing
            Threading.Thread.CurrentThread.CurrentCulture = culture
            Threading.Thread.CurrentThread.CurrentUICulture = uiCulture
        End Try
        answer.Status = If(answer.Error Is Nothing, context.Response.StatusCode, 500)
        answer.Location = context.Response.RedirectLocation
        answer.Html = output.ToString()
        Return answer
    End Function

    ''' <summary>Puts a value into a browser's session, as a page of the site does before it sends the browser on.</summary>
    Public Sub SetSession(sessionId As String, key As String, value As Object)
        If Not sessions.ContainsKey(sessionId) Then sessions(sessionId) = New SessionStateItemCollection()
        sessions(sessionId)(key) = value
    End Sub

    ''' <summary>The handler of the application's route (MVC, Web API) that the request's path takes, or Nothing (a page).</summary>
    Private Shared Function RoutedHandler(context As HttpContext) As IHttpHandler
        Dim wrapper As New HttpContextWrapper(context)
        Dim route As Routing.RouteData = Routing.RouteTable.Routes.GetRouteData(wrapper)
        If route Is Nothing OrElse TypeOf route.RouteHandler Is Routing.StopRoutingHandler Then Return Nothing
        Return route.RouteHandler.GetHttpHandler(New Routing.RequestContext(wrapper, route))
    End Function

    ''' <summary>The class of the page or control that ASP.NET compiles from the virtual path as asked (as Page.LoadControl asks it).</summary>
    Public Function CompiledClass(path As String) As String
        HttpContext.Current = New HttpContext(New SiteRequest("default.aspx", "", Nothing, New StringWriter()))
        Try
            Return BuildManager.GetCompiledType(path).BaseType.FullName
        Finally
            HttpContext.Current = Nothing
        End Try
    End Function

    ''' <summary>A request as the web server hands it on: a GET, or a POST of a url-encoded form (or of a body of another type).</summary>
    Private Class SiteRequest
        Inherits SimpleWorkerRequest

        Private ReadOnly form As Byte()
        Private ReadOnly contentType As String
        Private ReadOnly output As TextWriter
        Public ReadOnly Done As New Threading.ManualResetEvent(False)
        ''' <summary>The page the request comes from (a post-back's own page), as a browser sends it.</summary>
        Public Property Referer As String

        ''' <summary>form holds the body's bytes, one a character: a url-encoded form, or a multipart one with its contentType.</summary>
        Public Sub New(page As String, query As String, form As String, output As TextWriter, Optional contentType As String = Nothing)
            MyBase.New(page, query, output)
            If form IsNot Nothing Then Me.form = Text.Encoding.GetEncoding(28591).GetBytes(form)
            Me.contentType = If(contentType, "application/x-www-form-urlencoded")
            Me.output = output
        End Sub

        Public Overrides Function GetHttpVerbName() As String
            Return If(form Is Nothing, "GET", "POST")
        End Function

        ' A file the response sends (TransmitFile, WriteFile) goes out as text, as the rest of the answer.
        Public Overrides Sub SendResponseFromFile(filename As String, offset As Long, length As Long)
            Dim bytes As Byte() = File.ReadAllBytes(filename)
            output.Write(System.Text.Encoding.UTF8.GetString(bytes, CInt(offset), CInt(If(length < 0, bytes.Length - offset, length))))
        End Sub

        Public Overrides Function GetKnownRequestHeader(index As Integer) As String
            If form IsNot Nothing AndAlso index = HeaderContentType Then Return contentType
            If form IsNot Nothing AndAlso index = HeaderContentLength Then Return form.Length.ToString()
            If index = HeaderReferer AndAlso Referer IsNot Nothing Then Return Referer
            Return MyBase.GetKnownRequestHeader(index)
        End Function

        Public Overrides Function GetPreloadedEntityBody() As Byte()
            Return form
        End Function

        Public Overrides Function IsEntireEntityBodyIsPreloaded() As Boolean
            Return form IsNot Nothing
        End Function

        Public Overrides Function GetLocalPort() As Integer
            Return If(port = 0, MyBase.GetLocalPort(), port)
        End Function

        Public Overrides Sub EndOfRequest()
            MyBase.EndOfRequest()
            Done.Set()
        End Sub
    End Class

    ''' <summary>A request that came over HTTP (Listen), answered through the listener's response.</summary>
    Private Class ListenedRequest
        Inherits SimpleWorkerRequest

        Private ReadOnly context As Net.HttpListenerContext

        Public Sub New(context As Net.HttpListenerContext)
            MyBase.New(context.Request.Url.AbsolutePath.TrimStart("/"c), context.Request.Url.Query.TrimStart("?"c), TextWriter.Null)
            Me.context = context
        End Sub

        Public Overrides Function GetHttpVerbName() As String
            Return context.Request.HttpMethod
        End Function

        ' The whole path is the file's: SimpleWorkerRequest takes what follows a page's first folder as its path info.
        Public Overrides Function GetUriPath() As String
            Return context.Request.Url.AbsolutePath
        End Function

        Public Overrides Function GetFilePath() As String
            Return context.Request.Url.AbsolutePath
        End Function

        Public Overrides Function GetPathInfo() As String
            Return ""
        End Function

        ' A post's body, read from the listener's request.
        Public Overrides Function ReadEntityBody(buffer As Byte(), size As Integer) As Integer
            Return context.Request.InputStream.Read(buffer, 0, size)
        End Function

        Public Overrides Function GetKnownRequestHeader(index As Integer) As String
            Return context.Request.Headers(GetKnownRequestHeaderName(index))
        End Function

        Public Overrides Function GetUnknownRequestHeader(name As String) As String
            Return context.Request.Headers(name)
        End Function

        Public Overrides Function GetLocalPort() As Integer
            Return port
        End Function

        Public Overrides Sub SendStatus(statusCode As Integer, statusDescription As String)
            context.Response.StatusCode = statusCode
        End Sub

        Public Overrides Sub SendKnownResponseHeader(index As Integer, value As String)
            SendUnknownResponseHeader(GetKnownResponseHeaderName(index), value)
        End Sub

        Public Overrides Sub SendUnknownResponseHeader(name As String, value As String)
            If Not {"Content-Length", "Transfer-Encoding", "Connection", "Keep-Alive"}.Contains(name) Then context.Response.AddHeader(name, value)
        End Sub

        Public Overrides Sub SendResponseFromMemory(data As Byte(), length As Integer)
            context.Response.OutputStream.Write(data, 0, length)
        End Sub

        Public Overrides Sub EndOfRequest()
            context.Response.Close()
        End Sub
    End Class

End Class

<Serializable>
Public Class SiteAnswer
    Public Status As Integer
    Public Location As String
    Public Html As String
    Public [Error] As String
End Class

''' <summary>
''' A user's browser on the site: opens a page, fills its fields and posts it back with the form's own fields, as
''' a browser sends them; the test reads the rendered page.
''' </summary>
Public Class Browser

    Private ReadOnly login As String
    Private ReadOnly site As SiteHost
    Private ReadOnly sessionId As String = Guid.NewGuid().ToString("N").Substring(0, 24)
    Private ReadOnly fields As New List(Of KeyValuePair(Of String, String))
    Private ReadOnly files As New List(Of Tuple(Of String, String, Byte()))
    Public Property Path As String
    Public Property Query As String
    Public Property Answer As SiteAnswer

    Public Sub New(Optional login As String = Nothing, Optional site As SiteHost = Nothing)
        Me.login = login
        Me.site = site
    End Sub

    Public ReadOnly Property Html As String
        Get
            Return Answer.Html
        End Get
    End Property

    ''' <summary>The page's text as the user reads it: no tags, scripts or hidden values.</summary>
    Public ReadOnly Property Text As String
        Get
            Dim page As String = Regex.Replace(Answer.Html, "(?s)<script.*?</script>|<style.*?</style>", " ")
            Return Regex.Replace(HttpUtility.HtmlDecode(Regex.Replace(page, "<[^>]+>", " ")), "\s+", " ")
        End Get
    End Property

    ''' <summary>A value in this browser's session, as the page that sends it on would have left it.</summary>
    Public Function WithSession(key As String, value As Object) As Browser
        Call If(site, SiteHost.Current).SetSession(sessionId, key, value)
        Return Me
    End Function

    ''' <summary>GETs the page (path relative to the site's root) and keeps its form's fields.</summary>
    Public Function Open(path As String, Optional query As String = "") As Browser
        Me.Path = path
        Me.Query = query
        Return Send(Nothing)
    End Function

    ''' <summary>Sets a field (by the end of its name, as the control's ID gives it) for the next post-back.</summary>
    Public Function [Set](id As String, value As String) As Browser
        Dim name As String = FieldName(id)
        fields.RemoveAll(Function(f) f.Key = name)
        fields.Add(New KeyValuePair(Of String, String)(name, value))
        Return Me
    End Function

    ''' <summary>Chooses a file for a file input (by the end of its name): the next post-back sends the form as multipart.</summary>
    Public Function Upload(id As String, fileName As String, content As Byte()) As Browser
        files.Add(Tuple.Create(FieldName(id), fileName, content))
        Return Me
    End Function

    ''' <summary>Unchecks a check box (a browser then sends nothing for it).</summary>
    Public Function Uncheck(id As String) As Browser
        Dim name As String = FieldName(id)
        fields.RemoveAll(Function(f) f.Key = name)
        Return Me
    End Function

    ''' <summary>
    ''' Clicks a button, an image button or a link that posts back, found by the end of its ID; a button within an
    ''' update panel (the panel's ID given) as the page's script manager posts it back (Within).
    ''' </summary>
    Public Function Click(id As String, Optional within As String = Nothing) As Browser
        Dim button As Match = Regex.Match(Answer.Html, "<input[^>]*name=""([^""]*" & Regex.Escape(id) & ")""[^>]*>", RegexOptions.IgnoreCase)
        If button.Success Then
            Dim name As String = HttpUtility.HtmlDecode(button.Groups(1).Value)
            If button.Value.Contains("type=""image""") Then Return Send({"__EVENTTARGET=", name & ".x=1", name & ".y=1"})
            Return Send({"__EVENTTARGET=", name & "=" & Attribute(button.Value, "value")}.Concat(Me.Within(within, name)).ToArray())
        End If
        Dim link As Match = Regex.Match(Answer.Html, "id=""[^""]*" & Regex.Escape(id) & """[^>]*__doPostBack\(&#39;([^&]*)&#39;,&#39;([^&]*)&#39;\)", RegexOptions.IgnoreCase)
        If Not link.Success Then link = Regex.Match(Answer.Html, "id=""[^""]*" & Regex.Escape(id) & """[^>]*__doPostBack\('([^']*)','([^']*)'\)", RegexOptions.IgnoreCase)
        If Not link.Success Then Throw New InvalidOperationException("No button or link " & id & " on " & Path & Answered())
        Return PostBack(link.Groups(1).Value, link.Groups(2).Value)
    End Function

    ''' <summary>
    ''' Sets a field and posts back with it as the target, as a list with AutoPostBack (or the admin script's
    ''' postBackHiddenField) does. A list's change fires only when its value changes: choosing the option a list
    ''' already shows chosen sends nothing, as in a browser.
    ''' </summary>
    Public Function Change(id As String, value As String) As Browser
        Dim name As String = FieldName(id)
        If Field(id) = value AndAlso Regex.IsMatch(Answer.Html, "<select[^>]*name=""" & Regex.Escape(name) & """") Then Return Me
        [Set](id, value)
        Return PostBack(name)
    End Function

    ''' <summary>
    ''' The fields with which the page's script manager posts a control back within an update panel (found by the end
    ''' of its ID), as its PageRequestManager does: the manager's own field naming the panel and the control, which is
    ''' what Mono's script manager takes for an async postback, and __ASYNCPOST. None where no panel is given.
    ''' </summary>
    Private Function Within(panel As String, control As String) As String()
        If panel Is Nothing Then Return {}
        Dim manager As String = Regex.Match(Answer.Html, "PageRequestManager\._initialize\('([^']*)'").Groups(1).Value
        Dim panelId As String = Regex.Match(Answer.Html, "'[tf]([^']*\$" & Regex.Escape(panel) & ")'").Groups(1).Value
        If manager = "" OrElse panelId = "" Then Throw New InvalidOperationException("No update panel " & panel & " on " & Path & Answered())
        Return {manager & "=" & panelId & "|" & control, "__ASYNCPOST=true"}
    End Function

    ''' <summary>
    ''' What an async postback's answer (its entries length|type|id|content|) gives an update panel, found by the end
    ''' of its client ID, to show; Nothing where it gives that panel nothing (a whole page, or other panels only).
    ''' </summary>
    Public Function Panel(id As String) As String
        Dim at As Integer = 0
        Do
            Dim entry As Match = Regex.Match(Answer.Html.Substring(at), "^(\d+)\|([^|]*)\|([^|]*)\|")
            If Not entry.Success Then Return Nothing
            Dim content As String = Answer.Html.Substring(at + entry.Length, CInt(entry.Groups(1).Value))
            If entry.Groups(2).Value = "updatePanel" AndAlso entry.Groups(3).Value.EndsWith("_" & id) Then Return content
            at += entry.Length + content.Length + 1
        Loop
    End Function

    ''' <summary>Posts back with __EVENTTARGET and __EVENTARGUMENT, as a control's client script does.</summary>
    Public Function PostBack(target As String, Optional argument As String = "") As Browser
        Return Send({"__EVENTTARGET=" & target, "__EVENTARGUMENT=" & argument})
    End Function

    ''' <summary>Calls a service of the site as a page's script does: a GET, or a POST of the body (JSON unless another type is given); returns its answer.</summary>
    Public Function Service(path As String, Optional json As String = Nothing, Optional contentType As String = "application/json") As String
        ' the body's UTF-8 bytes, one a character, as the request takes a body
        If json IsNot Nothing Then json = System.Text.Encoding.GetEncoding(28591).GetString(System.Text.Encoding.UTF8.GetBytes(json))
        Dim answer As SiteAnswer = SiteHost.Current.Run(path, "", json, login, sessionId, contentType)
        If answer.Error IsNot Nothing Then Throw New InvalidOperationException(path & " failed: " & answer.Error)
        Return answer.Html
    End Function

    ''' <summary>The value the page's form holds for a field, found by the end of its name.</summary>
    Public Function Field(id As String) As String
        Dim name As String = FieldName(id)
        Return fields.Where(Function(f) f.Key = name).Select(Function(f) f.Value).FirstOrDefault()
    End Function

    ''' <summary>What the page answered, for a failure's message: the error it failed with, or a redirect's target.</summary>
    Private Function Answered() As String
        If Answer.Error IsNot Nothing Then Return " (which failed: " & Answer.Error.Split(ChrW(10))(0) & ")"
        Return If(Answer.Location Is Nothing, "", " (redirected to " & Answer.Location & "; the site's " & If(site, SiteHost.Current).LicenceState() & ")")
    End Function

    Private Function FieldName(id As String) As String
        Dim names = Regex.Matches(Answer.Html, "name=""([^""]+)""").Cast(Of Match).Select(Function(m) HttpUtility.HtmlDecode(m.Groups(1).Value))
        Dim name As String = names.FirstOrDefault(Function(n) n = id OrElse n.EndsWith("$" & id))
        If name Is Nothing Then Throw New InvalidOperationException("No field " & id & " on " & Path & Answered())
        Return name
    End Function

    Private Function Send(extra As String()) As Browser
        Dim form As String = Nothing, contentType As String = Nothing
        If extra IsNot Nothing Then
            Dim pairs = fields.Where(Function(f) f.Key <> "__EVENTTARGET" AndAlso f.Key <> "__EVENTARGUMENT").ToList()
            For Each pair In extra
                Dim at As Integer = pair.IndexOf("="c)
                pairs.Add(New KeyValuePair(Of String, String)(pair.Substring(0, at), pair.Substring(at + 1)))
            Next
            If files.Count = 0 Then
                form = String.Join("&", pairs.Select(Function(f) HttpUtility.UrlEncode(f.Key) & "=" & HttpUtility.UrlEncode(f.Value)))
            Else
                ' multipart/form-data, one byte a character
                Dim boundary As String = "----site" & Guid.NewGuid().ToString("N"), latin = System.Text.Encoding.GetEncoding(28591)
                Dim body As New System.Text.StringBuilder()
                For Each f In pairs
                    body.Append("--" & boundary & vbCrLf & "Content-Disposition: form-data; name=""" & f.Key & """" & vbCrLf & vbCrLf & latin.GetString(System.Text.Encoding.UTF8.GetBytes(f.Value)) & vbCrLf)
                Next
                For Each f In files
                    body.Append("--" & boundary & vbCrLf & "Content-Disposition: form-data; name=""" & f.Item1 & """; filename=""" & f.Item2 & """" & vbCrLf & "Content-Type: application/octet-stream" & vbCrLf & vbCrLf & latin.GetString(f.Item3) & vbCrLf)
                Next
                form = body.Append("--" & boundary & "--" & vbCrLf).ToString()
                contentType = "multipart/form-data; boundary=" & boundary
                files.Clear()
            End If
        End If
        Dim referer As String = If(form Is Nothing, Nothing, "http://127.0.0.1/" & Path & If(String.IsNullOrEmpty(Query), "", "?" & Query))
        Answer = If(site, SiteHost.Current).Run(Path, Query, form, login, sessionId, contentType, referer)
        If Answer.Error IsNot Nothing Then Throw New InvalidOperationException(Path & " failed: " & Answer.Error)
        ReadFields()
        Return Me
    End Function


    ''' <summary>The fields a browser would send with the page's form: inputs, checked boxes, selected options, text areas.</summary>
    Private Sub ReadFields()
        fields.Clear()
        For Each input As Match In Regex.Matches(Answer.Html, "<input\b[^>]*>", RegexOptions.IgnoreCase)
            Dim name As String = Attribute(input.Value, "name")
            Dim type As String = If(Attribute(input.Value, "type"), "text").ToLower()
            If name Is Nothing OrElse {"submit", "image", "button", "file", "reset"}.Contains(type) Then Continue For
            If (type = "checkbox" OrElse type = "radio") AndAlso Not Regex.IsMatch(input.Value, "\bchecked\b") Then Continue For
            fields.Add(New KeyValuePair(Of String, String)(name, If(Attribute(input.Value, "value"), If(type = "checkbox" OrElse type = "radio", "on", ""))))
        Next
        For Each sel As Match In Regex.Matches(Answer.Html, "(?s)<select\b[^>]*>.*?</select>", RegexOptions.IgnoreCase)
            Dim name As String = Attribute(Regex.Match(sel.Value, "<select\b[^>]*>").Value, "name")
            Dim options = Regex.Matches(sel.Value, "<option\b[^>]*>", RegexOptions.IgnoreCase).Cast(Of Match).ToList()
            Dim chosen = options.Where(Function(o) Regex.IsMatch(o.Value, "\bselected\b")).ToList()
            If chosen.Count = 0 AndAlso options.Count > 0 AndAlso Not sel.Value.Contains("multiple") Then chosen.Add(options(0))
            For Each o In chosen
                fields.Add(New KeyValuePair(Of String, String)(name, Attribute(o.Value, "value")))
            Next
        Next
        For Each area As Match In Regex.Matches(Answer.Html, "(?s)<textarea\b([^>]*)>(.*?)</textarea>", RegexOptions.IgnoreCase)
            ' a browser drops the line break that opens a text area's content (ASP.NET writes one before it)
            fields.Add(New KeyValuePair(Of String, String)(Attribute(area.Value, "name"), Regex.Replace(HttpUtility.HtmlDecode(area.Groups(2).Value), "^\r?\n", "")))
        Next
        fields.RemoveAll(Function(f) f.Key Is Nothing)
    End Sub

    Private Shared Function Attribute(tag As String, name As String) As String
        Dim m As Match = Regex.Match(tag, "\b" & name & "=""([^""]*)""", RegexOptions.IgnoreCase)
        Return If(m.Success, HttpUtility.HtmlDecode(m.Groups(1).Value), Nothing)
    End Function

End Class
