' Registers this type as an HTTP module at application start and maps the two form-configuration
' API routes when the module is first initialized. ASP.NET calls Init once per HttpApplication
' instance, so the shared counter, changed under the lock, keeps the routes from being mapped more
' than once.
Imports System.Web
Imports System.Web.Http
Imports System.Web.Hosting
Imports System.Web.Routing
Imports Microsoft.Web.Infrastructure.DynamicModuleHelper
Imports DrataVia.Api
Public Class FormsAppLoader
    Implements IHttpModule
    Private Shared _lock As New Object()
    Private Shared initCount As Int32 = 0
    Public Shared Sub PreStart()
        ' initCount is read without the lock here and is 0 only if no Init has run yet.
        If (initCount = 0) Then
            If (HostingEnvironment.IsHosted) Then
                DynamicModuleUtility.RegisterModule(GetType(FormsAppLoader))
            End If
        End If
    End Sub
    Public Sub Init(context As HttpApplication) Implements IHttpModule.Init
        SyncLock _lock
            initCount += 1
            ' Only the first Init, when the count goes from 0 to 1, maps routes, because mapping
            ' the same URLs again would duplicate them.
            If (initCount = 1) Then
                RegisterRoutes()
            End If
        End SyncLock
    End Sub
    Private Sub RegisterRoutes()
        ZallavanAppLoader.MapApiRoute("api/formconfig/updateconfig/", New With {.controller = "FormsEditor", .action = "UpdateConfig"}, New With {.httpMethod = New HttpMethodConstraint("POST")})
        ZallavanAppLoader.MapApiRoute("api/formconfig/test/", New With {.controller = "FormsEditor", .action = "Test"}, New With {.httpMethod = New HttpMethodConstraint("GET")})
    End Sub

    Private Sub Dispose() Implements IHttpModule.Dispose

    End Sub
End Class
