' Registers as both an HTTP handler and a module but does nothing in either role, so mapped
' requests get an empty response; the session marker makes session state available to them.
Imports System.Web

Namespace Handlers

Public Class RequestHandler
    Implements IHttpHandler, IHttpModule, System.Web.SessionState.IRequiresSessionState

    Public ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            Return True
        End Get
    End Property

    Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
    End Sub

    Public Sub Dispose() Implements IHttpModule.Dispose
    End Sub

    Public Sub Init(ByVal context As HttpApplication) Implements IHttpModule.Init
    End Sub
End Class
End Namespace
