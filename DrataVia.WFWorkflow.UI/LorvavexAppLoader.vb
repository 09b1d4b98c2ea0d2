' HTTP module that registers the mobile PWA routes in the shared API route table. PreStart adds
' the module to the pipeline when the code runs under a host. ASP.NET then calls Init for each
' application instance it creates. The shared lock and counter let only the first Init call
' register routes, so the same paths are never mapped twice.
Imports System.Web
Imports System.Web.Hosting
Imports Microsoft.Web.Infrastructure.DynamicModuleHelper
Imports DrataVia.Api

Public Class LorvavexAppLoader
    Implements IHttpModule

    Private Shared _lock As Object = New Object

    Private Shared initCount As Integer = 0

    Sub Init(context As HttpApplication) Implements IHttpModule.Init
        SyncLock _lock
            initCount += 1
            If (initCount = 1) Then
                RegisterRoutes()
            End If

        End SyncLock

    End Sub

    Private Sub RegisterRoutes()

        ZallavanAppLoader.MapApiRoute("mobile/sw", New With {.controller = "pwa", .action = "serviceworker"})

        ZallavanAppLoader.MapApiRoute("mobile/styles", New With {.controller = "pwa", .action = "styles"})
        ZallavanAppLoader.MapApiRoute("mobile/scripts", New With {.controller = "pwa", .action = "scripts"})

        ZallavanAppLoader.MapApiRoute("mobile/manifest", New With {.controller = "pwa", .action = "manifest"})
        ' The {size} segment is captured from the path and reaches the icon action as a route
        ' value.
        ZallavanAppLoader.MapApiRoute("mobile/icon/{size}", New With {.controller = "pwa", .action = "icon"})

    End Sub

    Public Shared Sub PreStart()

        Try

            ' Registration is skipped outside a hosting environment and once Init has already run.
            If initCount = 0 Then
                If HostingEnvironment.IsHosted = True Then
                    DynamicModuleUtility.RegisterModule(GetType(LorvavexAppLoader))
                End If
            End If
        Catch ex As Exception
            'Erro ao registrar o HTTP Module..
        End Try

    End Sub

    Public Sub Dispose() Implements IHttpModule.Dispose

    End Sub

End Class
