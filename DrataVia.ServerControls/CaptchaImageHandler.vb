Imports System.Drawing.Imaging
Imports System.Web

Public Class CaptchaImageHandler
    Implements System.Web.IHttpHandler
    Implements System.Web.SessionState.IReadOnlySessionState

    Public Sub ProcessRequest(context As HttpContext) Implements System.Web.IHttpHandler.ProcessRequest
        Dim CurrentApp As HttpApplication = context.ApplicationInstance

        Dim IDtoGet As String = CurrentApp.Request.QueryString("guid")

        Dim retImage As CaptchaImage = Nothing

        'check cache for image
        If Not String.IsNullOrWhiteSpace(IDtoGet) Then

            'the only way this could be in the cache at this point is if Session was false
            If String.IsNullOrEmpty(CurrentApp.Request.QueryString("s")) Then
                ' With no "s" query value the image is looked up in the application-wide cache
                ' by its guid. Otherwise it is looked up in the current session under the same
                ' key.
                retImage = HttpRuntime.Cache.Get(IDtoGet)
            Else
                retImage = HttpContext.Current.Session(IDtoGet)
            End If
        End If

        'if its not in cache bail out with a 404 error
        If retImage Is Nothing Then
            ' A blank guid, or one with no stored image, ends the request with 404 and writes
            ' no image.
            CurrentApp.Response.StatusCode = 404
            context.ApplicationInstance.CompleteRequest()
            Exit Sub
        End If

        Dim bitmap = retImage.RenderImage()
        bitmap.Save(CurrentApp.Context.Response.OutputStream, ImageFormat.Jpeg)
        bitmap.Dispose()


        CurrentApp.Response.ContentType = "image/jpeg"
        CurrentApp.Response.StatusCode = 200

        context.ApplicationInstance.CompleteRequest()
    End Sub

    ''' <summary>
    ''' Returning True lets ASP.NET reuse one instance across requests. This holds only while
    ''' the handler keeps no fields.
    ''' </summary>
    ReadOnly Property IsReusable As Boolean Implements System.Web.IHttpHandler.IsReusable
        Get
            Return True
        End Get
    End Property
End Class
