' Supports page content with two mechanisms. Per-module cache keys named ModuleName_InstanceId
' hold a minute timestamp, and responses are made dependent on them, so re-inserting a key expires
' those responses. A string dictionary, the index, is stored under "WFINDEXER" in the request
' context, the session and a cookie. GetCurrentIndexInfo reads it back in that order, and
' VerifyIndex checks pipe-separated name=value pairs against it.
Imports DrataVia.ValdaRex.Management
Imports DrataVia.Library.ContextManagement
Imports DrataVia.Library.Objects
Imports DrataVia.Library.Tools
Imports System.Web
Imports System.Web.UI
Imports System.Data
Imports System.Security.Cryptography

Public Class Content


    Public Sub New()

    End Sub

    ''' <summary>
    ''' The key is created only when it is missing, so an existing timestamp and the responses
    ''' cached against it stay valid. The response is then made dependent on the key either way.
    ''' </summary>
    Public Shared Sub AddCacheDependency(ByVal ModuleName As String, ByVal InstanceId As Integer)

        Dim item As String = ModuleName & "_" & InstanceId

        ' If it's the first time, create the cache dependency
        If (HttpContext.Current.Cache(item) Is Nothing) Then
            HttpContext.Current.Cache.Insert(item, Now.ToString(DateTime.Now.ToString("yyyyMMddHHmm")), Nothing, DateTime.MaxValue, TimeSpan.Zero, System.Web.Caching.CacheItemPriority.NotRemovable, Nothing)
        End If
        HttpContext.Current.Response.AddCacheItemDependency(item)
    End Sub

    Public Shared Sub RefreshCacheDependency(ByVal ModuleName As String, ByVal InstanceId As Integer, ByVal TimeOut As Integer)

        Dim item As String = ModuleName & "_" & InstanceId

        ' If it's the first time, create the cache dependency
        If (HttpContext.Current.Cache(item) Is Nothing OrElse TimeOut < 1) Then
            HttpContext.Current.Cache.Insert(item, Now.ToString(DateTime.Now.ToString("yyyyMMddHHmm")), Nothing, DateTime.MaxValue, TimeSpan.Zero, System.Web.Caching.CacheItemPriority.NotRemovable, Nothing)
        Else

            Dim tmp As String = HttpContext.Current.Cache(item)
            ' The stored value is read as yyyyMMddHHmm from its first twelve characters.
            Dim CacheTime As New Date(tmp.Substring(0, 4), tmp.Substring(4, 2), tmp.Substring(6, 2), tmp.Substring(8, 2), tmp.Substring(10, 2), 0)
            ' With a stored time of 10:30 and a TimeOut of 15, the key is replaced from 10:45 on,
            ' which invalidates the responses that depend on it.
            If CacheTime.AddMinutes(TimeOut) <= Now Then
                HttpContext.Current.Cache.Insert(item, Now.ToString(DateTime.Now.ToString("yyyyMMddHHmm")), Nothing, DateTime.MaxValue, TimeSpan.Zero, System.Web.Caching.CacheItemPriority.NotRemovable, Nothing)
            End If

        End If

    End Sub

    Public Shared Sub SetIndex(ByVal IndexInfo As Dictionary(Of String, String))
        ' The request context copy lets GetCurrentIndexInfo find the index again later in the same
        ' request, before it checks the session.
        ContextManager.SaveToContext("WFINDEXER", IndexInfo)

        ' Save the Index in the Session and the Cookie for retrieval after the pages has been shipped
        If (HttpContext.Current.Session("WFINDEXER") Is Nothing) Then
            HttpContext.Current.Session.Add("WFINDEXER", IndexInfo)
        Else
            HttpContext.Current.Session("WFINDEXER") = IndexInfo
        End If
        Dim cookieValue As String = String.Empty
        If IndexInfo IsNot Nothing Then
            ' Keys and values are URL-encoded, so {a: "1", b: "x y"} becomes "a=1&b=x+y". A
            ' Nothing IndexInfo writes an empty cookie.
            cookieValue = String.Join("&", IndexInfo.Select(Function(kv) HttpUtility.UrlEncode(kv.Key) & "=" & HttpUtility.UrlEncode(kv.Value)))
        End If
        Dim cookie As New HttpCookie("WFINDEXER", cookieValue)

        ' The cookie lasts 300 days and is marked Secure only when the request came over HTTPS.
        cookie.Expires = Now.AddDays(300)
        cookie.Secure = HttpContext.Current.Request.IsSecureConnection
        HttpContext.Current.Response.Cookies.Add(cookie)

    End Sub

    Public Shared Function GetCurrentIndexInfo() As Dictionary(Of String, String)
        Dim IndexInfo As Dictionary(Of String, String)
        ' Adquire if exists the Context page
        IndexInfo = ContextManager.GetFromContext("WFINDEXER")
        If IndexInfo IsNot Nothing Then Return IndexInfo

        ' Verify if is running a session 
        If (HttpContext.Current.Session IsNot Nothing) Then
            ' Adquire the Index in the Session 
            IndexInfo = CType(HttpContext.Current.Session("WFINDEXER"), Dictionary(Of String, String))
            If (IndexInfo IsNot Nothing) Then Return IndexInfo
        End If

        ' Aquire any indexes found in the cookie
        Dim cookie As HttpCookie = HttpContext.Current.Request.Cookies("WFINDEXER")
        If (cookie IsNot Nothing) Then
            ' The cookie is parsed as a query string, the reverse of SetIndex's encoding. A
            ' repeated key yields its values joined by commas.
            Dim values = HttpUtility.ParseQueryString(If(cookie.Value, String.Empty))
            IndexInfo = New Dictionary(Of String, String)
            For Each key As String In values.AllKeys
                If key IsNot Nothing Then IndexInfo(key) = values(key)
            Next
        End If

        If IndexInfo IsNot Nothing Then Return IndexInfo

        ' No index information could be determined
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns True when there is nothing to check or no current index. It returns False only when
    ''' a pair names a key in the current index whose value is non-empty and differs after trimming
    ''' and lower-casing. Unknown keys and empty values never block the content.
    ''' </summary>
    Public Shared Function VerifyIndex(ByVal IndexInfo As String)

        If String.IsNullOrEmpty(IndexInfo) Then
            ' There is no index Information to validate
            Return True
        End If

        Dim CurrentIndex As Dictionary(Of String, String) = GetCurrentIndexInfo()

        If CurrentIndex Is Nothing Then
            ' There is no current index 
            Return True
        End If

        ' split the indexinfo inside the dictionary
        Dim CompareInfo() As String = IndexInfo.Split("|")
        Dim indexname As String
        Dim IndexValue As String
        For i As Integer = 0 To UBound(CompareInfo)
            ' IndexOf above 0 skips pairs that start with "=". For "region=North|lang=" against
            ' {region: "south"}, region mismatches and False is returned. The lang pair has no
            ' value and would be ignored.
            If CompareInfo(i) <> "" AndAlso CompareInfo(i).IndexOf("=") > 0 Then
                indexname = CompareInfo(i).Split("=")(0)
                IndexValue = CompareInfo(i).Split("=")(1)
                If Not String.IsNullOrEmpty(IndexValue) Then
                    If Not CurrentIndex.ContainsKey(indexname) Then
                        Continue For
                    ElseIf Not String.IsNullOrEmpty(CurrentIndex(indexname)) AndAlso CurrentIndex(indexname).ToLower.Trim <> IndexValue.ToLower.Trim Then
                        Return False
                    End If
                End If
            End If
        Next

        ' Nothing found its ok to display the content
        Return True

    End Function

End Class
