Imports System.Web
Imports DrataVia.Monitoring

Namespace Configuration

    ''' <summary>
    ''' Unhandled errors of the application (Global_asax Application_Error).
    ''' </summary>
    Public Class [Error]

        ''' <summary>
        ''' Logs the last server error with the address requested. The error itself is left to
        ''' ASP.NET (customErrors).
        ''' </summary>
        Public Shared Sub LogErrorMessage()
            Dim ctx As HttpContext = HttpContext.Current
            Dim ex As Exception = ctx.Server.GetLastError()
            If ex Is Nothing Then Return
            Events.Raise(EventTypes.Error, "Application Error", ctx.Request.Url.ToString() & vbCrLf & ex.ToString(), EventCodes.ApplicationError, ex)
        End Sub

    End Class

End Namespace
