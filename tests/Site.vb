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
''' handler, compiled from its virtual path, with a signed-in user and a session: the try begins past the
''' application's BeginRequest, whose licence check stays in force. test.sh puts this assembly on MONO_PATH, so that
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
                Dim web As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "web"))
                _current = CType(ApplicationHost.CreateApplicationHost(GetType(SiteHost), "/", web), SiteHost)
                _current.Start()
            End If
            Return _current
        End Get
    End Property

    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing
    End Function

    Private Sub Start()
        Dim request As New SiteRequest("maintenance.htm", "", Nothing, New StringWriter())
        HttpRuntime.ProcessRequest(request)
        request.Done.WaitOne(TimeSpan.FromMinutes(2))
    End Sub

    ''' <summary>Runs the page (or handler) at path with the query and, for a post, the form; returns what it answered.</summary>
    Public Function Run(path As String, query As String, form As String, login As String, sessionId As String) As SiteAnswer
        Dim output As New StringWriter()
        Dim context As New HttpContext(New SiteRequest(path, query, form, output))
        context.ApplicationInstance = CType(Activator.CreateInstance(BuildManager.GetGlobalAsaxType()), HttpApplication)
        ' (the application's own handlers, e.g. PreSendRequestHeaders on Flush, read its Response through its context)
        GetType(HttpApplication).GetField("context", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).SetValue(context.ApplicationInstance, context)
        If login IsNot Nothing Then
            context.User = New System.Security.Principal.GenericPrincipal(New FormsIdentity(New FormsAuthenticationTicket(login, False, 30)), New String() {})
        End If
        If Not sessions.ContainsKey(sessionId) Then sessions(sessionId) = New SessionStateItemCollection()
        SessionStateUtility.AddHttpSessionStateToContext(context, New HttpSessionStateContainer(sessionId, sessions(sessionId), New HttpStaticObjectsCollection(), 20, False, HttpCookieMode.UseCookies, SessionStateMode.InProc, False))
        Dim answer As New SiteAnswer()
        HttpContext.Current = context
        ' as in the site's request, Response.End (and Redirect) aborts the page
        GetType(HttpContext).GetMethod("BeginTimeoutPossible", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(context, Nothing)
        Try
            CType(BuildManager.CreateInstanceFromVirtualPath("~/" & path, GetType(IHttpHandler)), IHttpHandler).ProcessRequest(context)
        Catch ex As Threading.ThreadAbortException
            Threading.Thread.ResetAbort()
        Catch ex As Exception
            answer.Error = ex.ToString()
        Finally
            HttpContext.Current = Nothing
        End Try
        If answer.Error Is Nothing Then context.Response.Flush()
        answer.Status = If(answer.Error Is Nothing, context.Response.StatusCode, 500)
        answer.Location = context.Response.RedirectLocation
        answer.Html = output.ToString()
        Return answer
    End Function

    ''' <summary>A request as the web server hands it on: a GET, or a POST of a url-encoded form.</summary>
    Private Class SiteRequest
        Inherits SimpleWorkerRequest

        Private ReadOnly form As Byte()
        Public ReadOnly Done As New Threading.ManualResetEvent(False)

        Public Sub New(page As String, query As String, form As String, output As TextWriter)
            MyBase.New(page, query, output)
            If form IsNot Nothing Then Me.form = Text.Encoding.UTF8.GetBytes(form)
        End Sub

        Public Overrides Function GetHttpVerbName() As String
            Return If(form Is Nothing, "GET", "POST")
        End Function

        Public Overrides Function GetKnownRequestHeader(index As Integer) As String
            If form IsNot Nothing AndAlso index = HeaderContentType Then Return "application/x-www-form-urlencoded"
            If form IsNot Nothing AndAlso index = HeaderContentLength Then Return form.Length.ToString()
            Return MyBase.GetKnownRequestHeader(index)
        End Function

        Public Overrides Function GetPreloadedEntityBody() As Byte()
            Return form
        End Function

        Public Overrides Function IsEntireEntityBodyIsPreloaded() As Boolean
            Return form IsNot Nothing
        End Function

        Public Overrides Sub EndOfRequest()
            MyBase.EndOfRequest()
            Done.Set()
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
    Private ReadOnly sessionId As String = Guid.NewGuid().ToString("N").Substring(0, 24)
    Private ReadOnly fields As New List(Of KeyValuePair(Of String, String))
    Public Property Path As String
    Public Property Query As String
    Public Property Answer As SiteAnswer

    Public Sub New(Optional login As String = Nothing)
        Me.login = login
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

    ''' <summary>Unchecks a check box (a browser then sends nothing for it).</summary>
    Public Function Uncheck(id As String) As Browser
        Dim name As String = FieldName(id)
        fields.RemoveAll(Function(f) f.Key = name)
        Return Me
    End Function

    ''' <summary>Clicks a button, an image button or a link that posts back, found by the end of its ID.</summary>
    Public Function Click(id As String) As Browser
        Dim button As Match = Regex.Match(Answer.Html, "<input[^>]*name=""([^""]*" & Regex.Escape(id) & ")""[^>]*>", RegexOptions.IgnoreCase)
        If button.Success Then
            Dim name As String = HttpUtility.HtmlDecode(button.Groups(1).Value)
            If button.Value.Contains("type=""image""") Then Return Send({"__EVENTTARGET=", name & ".x=1", name & ".y=1"})
            Return Send({"__EVENTTARGET=", name & "=" & Attribute(button.Value, "value")})
        End If
        Dim link As Match = Regex.Match(Answer.Html, "id=""[^""]*" & Regex.Escape(id) & """[^>]*__doPostBack\(&#39;([^&]*)&#39;,&#39;([^&]*)&#39;\)", RegexOptions.IgnoreCase)
        If Not link.Success Then link = Regex.Match(Answer.Html, "id=""[^""]*" & Regex.Escape(id) & """[^>]*__doPostBack\('([^']*)','([^']*)'\)", RegexOptions.IgnoreCase)
        If Not link.Success Then Throw New InvalidOperationException("No button or link " & id & " on " & Path)
        Return PostBack(link.Groups(1).Value, link.Groups(2).Value)
    End Function

    ''' <summary>Sets a list or field that posts back on change (AutoPostBack), and posts it back as its change does.</summary>
    Public Function Change(id As String, value As String) As Browser
        [Set](id, value)
        Return PostBack(FieldName(id))
    End Function

    ''' <summary>Posts back with __EVENTTARGET and __EVENTARGUMENT, as a control's client script does.</summary>
    Public Function PostBack(target As String, Optional argument As String = "") As Browser
        Return Send({"__EVENTTARGET=" & target, "__EVENTARGUMENT=" & argument})
    End Function

    ''' <summary>The value the page's form holds for a field, found by the end of its name.</summary>
    Public Function Field(id As String) As String
        Dim name As String = FieldName(id)
        Return fields.Where(Function(f) f.Key = name).Select(Function(f) f.Value).FirstOrDefault()
    End Function

    Private Function FieldName(id As String) As String
        Dim names = Regex.Matches(Answer.Html, "name=""([^""]+)""").Cast(Of Match).Select(Function(m) HttpUtility.HtmlDecode(m.Groups(1).Value))
        Dim name As String = names.FirstOrDefault(Function(n) n = id OrElse n.EndsWith("$" & id))
        If name Is Nothing Then Throw New InvalidOperationException("No field " & id & " on " & Path)
        Return name
    End Function

    Private Function Send(extra As String()) As Browser
        Dim form As String = Nothing
        If extra IsNot Nothing Then
            Dim pairs = fields.Where(Function(f) f.Key <> "__EVENTTARGET" AndAlso f.Key <> "__EVENTARGUMENT").Select(Function(f) HttpUtility.UrlEncode(f.Key) & "=" & HttpUtility.UrlEncode(f.Value)).ToList()
            For Each pair In extra
                Dim at As Integer = pair.IndexOf("="c)
                pairs.Add(HttpUtility.UrlEncode(pair.Substring(0, at)) & "=" & HttpUtility.UrlEncode(pair.Substring(at + 1)))
            Next
            form = String.Join("&", pairs)
        End If
        Answer = SiteHost.Current.Run(Path, Query, form, login, sessionId)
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
            fields.Add(New KeyValuePair(Of String, String)(Attribute(area.Value, "name"), HttpUtility.HtmlDecode(area.Groups(2).Value)))
        Next
        fields.RemoveAll(Function(f) f.Key Is Nothing)
    End Sub

    Private Shared Function Attribute(tag As String, name As String) As String
        Dim m As Match = Regex.Match(tag, "\b" & name & "=""([^""]*)""", RegexOptions.IgnoreCase)
        Return If(m.Success, HttpUtility.HtmlDecode(m.Groups(1).Value), Nothing)
    End Function

End Class
