' Hooks an HTTP module into the ASP.NET pipeline and, on the first module initialization in the
' app domain, maps four API routes to the AlvitixLorvavex controller. The shared PreStart
' registers the module type when running under ASP.NET hosting. ASP.NET then calls Init once per
' HttpApplication instance. The shared counter, guarded by the shared lock, makes sure only the
' first of those calls maps the routes.
Imports Microsoft.Web.Infrastructure.DynamicModuleHelper
Imports System.Web
Imports DrataVia.Api

Public Class AlvitixAppLoader
    Implements IHttpModule


    ''' <summary>
    ''' Shared by all module instances, because ASP.NET can initialize several HttpApplication
    ''' instances at the same time.
    ''' </summary>
    Private Shared _lock As New Object
    ''' <summary>
    ''' Counts Init calls across every instance in the app domain. It is only ever incremented.
    ''' </summary>
    Private Shared initCount As Integer = 0

#Region "Methods"


    Public Shared Sub PreStart()
        Try
            ' The counter is still zero here because no instance has been initialized yet, so
            ' registration happens before any Init.
            If initCount = 0 Then
                If System.Web.Hosting.HostingEnvironment.IsHosted Then
                    DynamicModuleUtility.RegisterModule(GetType(AlvitixAppLoader))
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    Public Sub Init(context As HttpApplication) Implements IHttpModule.Init
        SyncLock _lock
            initCount += 1
            ' Only the first call maps routes. For example, a third pooled application raises the
            ' count to 3 and skips mapping, so the routes are not added twice.
            If initCount = 1 Then
                RegisterRoutes()
            End If
        End SyncLock
    End Sub

    Private Sub RegisterRoutes()

        ' Controller "AlvitixLorvavex" resolves to AlvitixLorvavexController, and each route accepts only the
        ' HTTP verbs listed.
        ZallavanAppLoader.MapApiRoute("api/alvitix/forms/{formid}/process-items/{itemProcessId}/activities/{activityid}/outofrange/", New With {.controller = "AlvitixLorvavex", .action = "UpdateLocationOutOfRange", .httpMethod = New System.Web.Routing.HttpMethodConstraint("POST", "PUT")})
        ZallavanAppLoader.MapApiRoute("api/alvitix/forms/{formid}/items/{itemid}/sources/", New With {.controller = "AlvitixLorvavex", .action = "GetFormItemDataSources", .httpMethod = New System.Web.Routing.HttpMethodConstraint("POST", "PUT")})
        ZallavanAppLoader.MapApiRoute("api/alvitix/forms/offline/", New With {.controller = "AlvitixLorvavex", .action = "ListOffline", .httpMethod = New System.Web.Routing.HttpMethodConstraint("GET")})
        ZallavanAppLoader.MapApiRoute("api/alvitix/forms/offline/{offlineid}/exec/", New With {.controller = "AlvitixLorvavex", .action = "ExecOffline", .httpMethod = New System.Web.Routing.HttpMethodConstraint("POST", "PUT")})

    End Sub

    ''' <summary>
    ''' Has nothing to release, since the module holds no per-instance resources.
    ''' </summary>
    Public Sub Dispose() Implements IHttpModule.Dispose

    End Sub

#End Region


End Class
