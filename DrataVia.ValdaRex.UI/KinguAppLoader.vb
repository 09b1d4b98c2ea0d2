Imports System.Web.Http
Imports System.Web.Routing

Imports Microsoft.Web.Infrastructure.DynamicModuleHelper
Imports System.Web

Imports DrataVia.Api

Public Class KinguAppLoader : Implements IHttpModule

    Private Shared _lock As Object = New Object()
    Private Shared initCount As Integer = 0

    ' Add to PreApplicationStartMethod
    Public Shared Sub PreStart()
        Try
            ' Registration only happens under ASP.NET hosting, and any exception here is
            ' ignored.
            If initCount = 0 AndAlso System.Web.Hosting.HostingEnvironment.IsHosted Then
                DynamicModuleUtility.RegisterModule(GetType(KinguAppLoader))
            End If
        Catch e As Exception

        End Try
    End Sub

    Public Sub Init(ByVal context As System.Web.HttpApplication) Implements System.Web.IHttpModule.Init

        ' If we weren't running once, at app start
        SyncLock _lock
            ' Init runs for every HttpApplication instance the pool creates. The shared
            ' counter under the lock limits route and skin setup to the first one, so routes
            ' are not added more than once.
            initCount = initCount + 1
            If initCount = 1 Then
                RegisterRoutes()
                DefineTelerikSettings()
            End If
        End SyncLock

    End Sub

    Private Sub DefineTelerikSettings()
        ' Telerik skins must be set in Web.config, but that is 
        ' problematic when ValdaRex updates overwrite/merge code changes, etc.
        ' Telerik specifically recommends setting these at startup in code 
        ' This must be BEFORE the first usage of a Telerik object or control tag is encountered, 
        ' not waiting for PageLoad, because that is too late.
        System.Configuration.ConfigurationManager.AppSettings("Telerik.Skin") = "Metro"

        ' Lightweight rendering of their controls instead of the bloated, 
        ' overly complicated IFRAMES and Literal JS/CSS that was used before.
        System.Configuration.ConfigurationManager.AppSettings("Telerik.Web.UI.RenderMode") = "Lightweight"

        System.Configuration.ConfigurationManager.AppSettings("Telerik.Web.UI.ComboBox.RenderMode") = "Lightweight"

    End Sub


    Private Sub RegisterRoutes()

        ' Each call goes to the top of the table, so these end up in reverse order. Their URLs
        ' differ, so that order does not change matching.
        MapApiRoute("api/config", New With {.controller = "kingusetup", .action = "Config"})
        MapApiRoute("theme/accessdenied", New With {.controller = "kingusetup", .action = "AccessLog"})
        MapApiRoute("theme/html5", New With {.controller = "theme", .action = "Html5"})
        MapApiRoute("theme/admin", New With {.controller = "theme", .action = "Admin"})

        MapApiRoute("theme/styles", New With {.controller = "theme", .action = "Styles"})
        MapApiRoute("theme/scripts", New With {.controller = "theme", .action = "Scripts"})
    End Sub

    Public Shared Sub MapApiRoute(url As String, defaults As Object)
        Dim routes = RouteTable.Routes
        ' MapHttpRoute appends to the table. A fresh Guid name keeps the route names unique.
        Dim route = routes.MapHttpRoute(Guid.NewGuid.ToString(), url, defaults)
        ' Moving the route to index 0 lets it match before routes registered earlier.
        routes.Remove(route)
        routes.Insert(0, route)
    End Sub

    Public Sub Dispose() Implements System.Web.IHttpModule.Dispose

    End Sub

End Class
