' Serves a protected file over HTTP. The request's fileinfo parameter and the current user go to
' Encryption.GetReadURL, which yields a virtual path or nothing. The mapped file is decrypted by
' Encryption.DecryptFile and written out with caching turned off. GetContentType picks the MIME
' type from that path; unknown types are sent as a download. Each successful view is logged as
' information, and any exception is logged as a warning followed by a redirect to the error page.
Imports System.Web
Imports DrataVia.Monitoring

Public Class EncriptedFileHandler
    Implements IHttpHandler

#Region "Members"
    ''' <summary>
    ''' Filled lazily by ContentTypes and shared by every handler instance.
    ''' </summary>
    Private Shared _contentTypes As System.Collections.Hashtable
#End Region

    Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim app As HttpApplication = context.ApplicationInstance
        Dim response As HttpResponse = context.Response
        Try
            Dim fileInfo = Encryption.GetReadURL(context.Request.Params("fileinfo"), context.User)

            If (String.IsNullOrWhiteSpace(fileInfo)) Then
                ' Passing False keeps Redirect from ending the response with a
                ' ThreadAbortException, which the Catch below would otherwise log as a failure.
                ' Exit Sub then stops the work.
                context.Response.Redirect("\accessdenied.htm", False)
                Exit Sub
            End If

            Dim filename As String = context.Server.MapPath(fileInfo)

            response.BinaryWrite(Encryption.DecryptFile(filename))
            ' An expiry in the past combined with NoCache keeps browsers and proxies from storing
            ' the decrypted content.
            response.Cache.SetExpires(Now.AddMinutes(-1))
            response.Cache.SetCacheability(HttpCacheability.NoCache)
            response.Cache.SetValidUntilExpires(False)
            response.ContentType = GetContentType(fileInfo)
            response.Charset = "utf-8"

            If (response.ContentType = "application/octet-stream") Then

                ' For example, "docs/report.pdf.encrypted" becomes "docs/report.pdf" here and
                ' "report.pdf" after the slash step.
                Dim originalfilename As String = fileInfo.Replace(".encrypted", String.Empty)

                If (originalfilename.Contains("/")) Then
                    originalfilename = originalfilename.Substring(originalfilename.LastIndexOf("/") + 1)
                End If

                response.AppendHeader("content-disposition", String.Format("attachment; filename={0}", originalfilename))
            End If

            app.Response.StatusCode = 200
            app.CompleteRequest()


            Events.Raise(EventTypes.Informations, "EncriptedContentView", String.Format("User:{0} / Filename:{1}", context.User.Identity.Name, fileInfo), EventCodes.DefaultProjectCategory, Nothing)

        Catch ex As Exception
            Events.Raise(EventTypes.Warnings, "EncryptedFileReader", ex.ToString, EventCodes.DefaultProjectCategory, Nothing)
            context.Response.Redirect("\error.htm")
        End Try

    End Sub

    Private Shared ReadOnly Property ContentTypes() As System.Collections.Hashtable
        Get
            If (_contentTypes Is Nothing) Then
                _contentTypes = New Hashtable From {
                    {"html", "text/html"},
                    {"htm", "text/html"},
                    {"txt", "text/plain"},
                    {"jpg", "image/jpg"},
                    {"jpeg", "image/jpg"},
                    {"png", "image/png"},
                    {"gif", "image/gif"}
                }
            End If

            Return _contentTypes
        End Get

    End Property
    Private Function GetContentType(filename As String) As String

        filename = filename.ToLower

        For Each contentType_aux As Object In ContentTypes.Keys
            ' A match needs a dot on both sides, so "img/photo.png.encrypted" matches png but
            ' "photo.png" falls to the default. Hashtable order is not fixed, so a path holding
            ' two known extensions may match either one.
            If (filename.Contains($".{contentType_aux}.")) Then
                Return CStr(ContentTypes.Item(contentType_aux))
            End If
        Next
        Return "application/octet-stream" 'Default value
    End Function

    ''' <summary>
    ''' Returning True lets one instance serve many requests; the handler keeps no per-request
    ''' fields, only the shared table.
    ''' </summary>
    Public ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            Return True
        End Get
    End Property
End Class
