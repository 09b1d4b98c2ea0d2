' Serves a JPEG snapshot of one of the portal's own pages, running under impersonated credentials
' when a setting supplies them. ProcessRequest reads the query parameters into instance fields and
' only accepts a target on the request's own host and port. It first tries a stored, unexpired
' thumbnail through GetImageFromDB. Failing that, ReadImageThumbnail renders a new one and records
' it. A blank bitmap of the requested size is the last fallback. The fields carry per-request
' state between these methods, and the impersonation started at the top is ended in the Finally
' block.
Imports System.ComponentModel
Imports System.Web

Imports System.Drawing
Imports System.Drawing.Imaging

Public Class ThumbHandler
    Implements System.Web.IHttpHandler

#Region "Public Properties"

    Public ReadOnly Property IsReusable() As Boolean Implements System.Web.IHttpHandler.IsReusable
        Get
            ' False because the instance fields hold the state of one request.
            Return False
        End Get
    End Property

#End Region
#Region "Private fields"
    Dim _Url As String
    Dim _http As String = "http://" 'Default to http
    Dim _Width As Int16 = 220
    Dim _Height As Int16 = 200
    Dim _ImagePath As String = String.Empty
    Dim _ReturnImage As Bitmap
    Dim _Expiration As String = "00:05" ' format HH:mm - default to 5 minutes 
    Dim _ExpiresNow As Boolean = False
    Dim _Authentication As String = String.Empty
#End Region

#Region "Methods"

    Public Sub ProcessRequest(ByVal context As System.Web.HttpContext) Implements System.Web.IHttpHandler.ProcessRequest
        Dim response As HttpResponse = context.Response
        Dim request As HttpRequest = context.Request

        Dim credentials = Library.Settings.GetSetting("WFFramework.Security.Credentials", String.Empty)

        Dim contextInfo As String = String.Empty
        If Not String.IsNullOrWhiteSpace(credentials) Then
            contextInfo = Library.Impersonation.StartImpersonation(credentials)
        End If

        Try

        'get the parms from the url.
        _Url = request("URL")
        ' response.End stops the request here, and control still leaves through the Finally block,
        ' so impersonation is ended.
        If String.IsNullOrEmpty(_Url) Then response.End()

        'get the ssl flag
        If Not String.IsNullOrEmpty(request("SSLREQ")) Then
            _http = "https://"
        End If

        'do we need to decode it
        If Not String.IsNullOrEmpty(request("ENCODEDREQ")) Then
            _Url = Library.Encryption.DecQueryStr(_Url)
        End If

        'Set the width. Default to 220 if it is not present
        If Not String.IsNullOrEmpty(request("WIDTH")) AndAlso IsNumeric(request("WIDTH")) Then
            ' Absent or non-numeric values keep the 220 default; HEIGHT below keeps 200 the same
            ' way.
            _Width = CShort(request("WIDTH"))
        End If

        'Set the Height. Default to 200 if it is not present
        If Not String.IsNullOrEmpty(request("HEIGHT")) AndAlso IsNumeric(request("HEIGHT")) Then
            _Height = CShort(request("HEIGHT"))
        End If

        'determine if the caller wants a fresh snapshot now
        If Not String.IsNullOrEmpty(request("EXPIRESNOW")) Then
            _ExpiresNow = True
        End If

        'get the authentication json if required
        If Not String.IsNullOrEmpty(request("AUTHENTICATION")) Then
            _Authentication = request("AUTHENTICATION")
        End If

        'if the authentication object is being passed, then decrypt it
        If Not String.IsNullOrWhiteSpace(_Authentication) AndAlso _Authentication.IndexOf("|") = -1 Then
            _Authentication = Library.Encryption.Decrypt(_Authentication)
        End If

        ' The "HH:mm" value is split on ":" when a new thumbnail's expiry is set, so "02:00" means
        ' two hours.
        _Expiration = Library.Settings.GetSetting("WFFramework.ThumbnailExpiration", "02:00")

        _ImagePath = Library.Settings.GetSetting("WFFramework.ThumbnailPath", "~/WWWTHUMBS/")
        ' The trailing slash lets stored file names be appended directly to the mapped folder
        ' path.
        If Not _ImagePath.EndsWith("/") Then _ImagePath &= "/"
        _ImagePath = context.Server.MapPath(_ImagePath)

        'Adjust the url if required
        If Not String.IsNullOrWhiteSpace(_Authentication) Then
            ' The target becomes the login handler on this host, carrying the encrypted
            ' credentials and the original address as returnurl. This wrapped URL is also the
            ' database key for the thumbnail.
            _Url = String.Format("{0}/default.ashx?USERLOGIN={1}&returnurl={2}", Web.HttpContext.Current.Request.Url.Authority.ToString, Library.Encryption.EncQueryStr(_Authentication), _Url)
        End If

        'only the portal's own pages (this host and port) are rendered
        Dim target As Uri = Nothing
        ' For example, "localhost:8080/page.aspx" passes for a request to localhost:8080, while
        ' any other host, port or malformed address ends the request.
        If Not Uri.TryCreate(_http & _Url, UriKind.Absolute, target) OrElse Not target.Authority.Equals(request.Url.Authority, StringComparison.OrdinalIgnoreCase) Then response.End()

        ' The folder must exist before the thumbnailer writes its file there.
        Library.Folders.Create(_ImagePath, Nothing)

        _ReturnImage = GetImageFromDB()

        If _ReturnImage Is Nothing Then ReadImageThumbnail()

        If _ReturnImage Is Nothing Then
            _ReturnImage = New Bitmap(_Width, _Height)
        End If

        Dim app As HttpApplication = context.ApplicationInstance
        ' The image is always sent as JPEG, whatever its source, and is disposed once written.
        _ReturnImage.Save(app.Context.Response.OutputStream, ImageFormat.Jpeg)
        _ReturnImage.Dispose()

        app.Response.ContentType = "image/jpeg"
        app.Response.StatusCode = 200
        ' CompleteRequest skips the remaining pipeline events after the image has been written.
        context.ApplicationInstance.CompleteRequest()
        Finally
            If Not String.IsNullOrWhiteSpace(contextInfo) Then
                Library.Impersonation.EndImpersonation(contextInfo)
            End If
        End Try

    End Sub

    Private Function GetImageFromDB() As Bitmap
        'Get the thumb from the DB. If it is not found, or it is expired, the variable at the
        'top will still be nothing when we return, and the thumb can be created as a jpg/image asset

        Dim tn As DrataVia.Objects.Thumbnails =
            DrataVia.DataMapper.DBContext.FindItem(Of DrataVia.Objects.Thumbnails)(
                "Url", _Url, Nothing, Nothing, Library.CacheManagement.CacheType.Renew)

        ' A missing row or one with Id 0 counts as not found.
        If tn Is Nothing OrElse tn.Id = 0 Then
            Return Nothing
        End If

        ' When the row has expired, or the caller asked for a fresh snapshot, the file and the row
        ' are both removed so a new thumbnail is made.
        If Now >= tn.Expiration OrElse _ExpiresNow Then
            Library.Files.DeleteFile(_ImagePath & tn.Filename, Nothing)
            DrataVia.DataMapper.DBContext.DeleteItem(tn, Nothing, False)
            Return Nothing
        End If

        If Library.Files.FileExists(_ImagePath & tn.Filename) Then
            Return New Bitmap(_ImagePath & tn.Filename)
        End If

        ' A row whose file has vanished is dropped so that ReadImageThumbnail can replace it.
        DrataVia.DataMapper.DBContext.DeleteItem(tn, Nothing, False)
        Return Nothing
    End Function

    Private Sub ReadImageThumbnail()

        Dim urlThumb As New Library.Imaging.URLThumbnailer
        Dim strippedUrl As String = _Url
        ' Only the query string is cut, and only when "?" is past index 1; "host/a.aspx?x=1"
        ' becomes "host/a.aspx".
        If strippedUrl.IndexOf("?") > 1 Then strippedUrl = strippedUrl.Substring(0, strippedUrl.IndexOf("?"))
        ' That example gives "TN_host_a_aspx" followed by the current date as dd_MM_yyyy and
        ' ".jpg".
        Dim tnFile As String = String.Concat(_ImagePath, "TN_", strippedUrl.Replace("/", "_").Replace(".", "_"), Now.Date.ToString("dd_MM_yyyy"), ".jpg")

        Dim tnWidth As Short = 1024
        Dim tnHeight As Short = 768

        ' The page is captured at least 1024x768, enlarged to the requested size if that is
        ' bigger.
        If tnWidth < _Width Then tnWidth = _Width
        If tnHeight < _Height Then tnHeight = _Height

        Try
        urlThumb.CreateThumbnail(_http & _Url, tnFile, _Height, _Width, 0, tnWidth, tnHeight, 200000)

        If urlThumb.Thumbnail IsNot Nothing Then
            ' Copying the image keeps it usable after the thumbnailer is disposed in the Finally
            ' block.
            _ReturnImage = New Bitmap(urlThumb.Thumbnail)

            Dim tn As New DrataVia.Objects.Thumbnails
            With tn
                .Expiration = Now.AddHours(_Expiration.Split(":")(0)).AddMinutes(_Expiration.Split(":")(1))
                ' The file name is stored relative to the thumbnail folder, matching how
                ' GetImageFromDB rebuilds the path.
                .Filename = tnFile.Replace(_ImagePath, String.Empty)
                .Url = _Url
            End With
            DrataVia.DataMapper.DBContext.AddItem(tn, Nothing)
        End If
        Finally
            urlThumb.Dispose()
        End Try
    End Sub

#End Region

End Class
