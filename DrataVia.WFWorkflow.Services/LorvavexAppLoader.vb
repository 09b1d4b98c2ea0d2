' Wires the Lorvavex Web API into an ASP.NET application. PreStart, run during pre-application
' start, registers this class as an HTTP module and adds a virtual path provider for files
' embedded in assemblies. Each module Init bumps a shared counter under a lock, and only the first
' call registers the routes and starts the periodic tasks. OverrideableHttpMethodConstraint lets a
' POST carrying an X-HTTP-Method-Override header match routes meant for DELETE, HEAD or PUT. The
' nested provider classes map "~/EmbeddedResource/<assembly>/<resource>" paths onto manifest
' resource streams.
Imports System.IO
Imports System.Reflection
Imports System.Web
Imports System.Web.Hosting
Imports System.Web.Http
Imports System.Web.Routing
Imports DrataVia.Api
Imports DrataVia.Monitoring
Imports DrataVia.Monitoring.Events

Public Class LorvavexAppLoader
    Implements System.Web.IHttpModule

    ''' <summary>
    ''' _lock guards initCount, and both are shared, so the count spans every HttpApplication
    ''' instance in the app domain.
    ''' </summary>
    Private Shared _lock As New Object()
    ''' <summary>
    ''' Counts Init calls. Nothing lowers it, because Dispose is empty.
    ''' </summary>
    Private Shared initCount As Integer = 0


    Public Shared Sub PreStart()
        Try
            ' This check reads the counter without the lock, so registration happens only while no
            ' Init has run. Outside a hosted environment nothing is registered, and any exception
            ' is swallowed, so startup goes on without the module or the provider.
            If initCount = 0 Then
                If HostingEnvironment.IsHosted Then
                    ' DynamicModuleUtility is part of the Microsoft.Web.Infrastructure
                    '   library, used to register IHttpModule components during the
                    '   the PreApplicationStartMethod
                    Microsoft.Web.Infrastructure.DynamicModuleHelper.DynamicModuleUtility.RegisterModule(GetType(LorvavexAppLoader))
                    ' Provider to serve virtual file resources from assemblies
                    HostingEnvironment.RegisterVirtualPathProvider(New AssemblyResourceVirtualPathProvider())

                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' ASP.NET may call Init on several module instances. Because of the shared counter, routes are
    ''' mapped and tasks started once per app domain, by whichever call comes first.
    ''' </summary>
    Public Sub Init(context As HttpApplication) Implements System.Web.IHttpModule.Init
        SyncLock _lock
            ' To allow for this module's being loaded more than once per app,
            '   use a reference counter
            initCount += 1
            '  Register routes the first time only
            If (initCount = 1) Then
                RegisterRoutes()
                ' The background tasks start with the application.
                LorvavexPeriodicTaskBase.Start()
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Routes are tried newest first: MapApiRoute puts each new route at the head of the table.
    ''' The method constraints tell apart routes that share a template.
    ''' </summary>
    Private Sub RegisterRoutes()
        ZallavanAppLoader.MapApiRoute("api/lorvavex/modules/", New With {.controller = "LorvavexProcess", .action = "ListModules"}, New With {.httpMethod = New HttpMethodConstraint("GET")})
        ' The id is optional, so a POST or PUT to "api/lorvavex/procs/" also reaches SaveProcess.
        ZallavanAppLoader.MapApiRoute("api/lorvavex/procs/{id}", New With {.id = RouteParameter.Optional, .controller = "LorvavexProcess", .action = "SaveProcess"}, New With {.httpMethod = New OverrideableHttpMethodConstraint("POST", "PUT")})
        ' This route has no default for id, so a GET on "api/lorvavex/procs/" skips it and reaches
        ' ListProcesses (mapped below).
        ZallavanAppLoader.MapApiRoute("api/lorvavex/procs/{id}", New With {.controller = "LorvavexProcess", .action = "GetProcess"}, New With {.httpMethod = New HttpMethodConstraint("GET")})
        ' Lock, unlock, activate and deactivate each accept POST, PUT, or a POST overridden to
        ' PUT.
        ZallavanAppLoader.MapApiRoute("api/lorvavex/procs/{id}/lock", New With {.controller = "LorvavexProcess", .action = "LockProcess"}, New With {.httpMethod = New OverrideableHttpMethodConstraint("POST", "PUT")})
        ZallavanAppLoader.MapApiRoute("api/lorvavex/procs/{id}/unlock", New With {.controller = "LorvavexProcess", .action = "UnlockProcess"}, New With {.httpMethod = New OverrideableHttpMethodConstraint("POST", "PUT")})
        ZallavanAppLoader.MapApiRoute("api/lorvavex/procs/{id}/activate", New With {.controller = "LorvavexProcess", .action = "ActivateProcess"}, New With {.httpMethod = New OverrideableHttpMethodConstraint("POST", "PUT")})
        ZallavanAppLoader.MapApiRoute("api/lorvavex/procs/{id}/deactivate", New With {.controller = "LorvavexProcess", .action = "DeactivateProcess"}, New With {.httpMethod = New OverrideableHttpMethodConstraint("POST", "PUT")})
        ZallavanAppLoader.MapApiRoute("api/lorvavex/procs/{id}/steps", New With {.controller = "LorvavexProcess", .action = "ListSteps"}, New With {.httpMethod = New HttpMethodConstraint("GET")})
        ' SaveNodes and ListNodes share this template: POST or PUT to "procs/7/nodes" reaches
        ' SaveNodes, and GET reaches ListNodes.
        ZallavanAppLoader.MapApiRoute("api/lorvavex/procs/{id}/nodes", New With {.controller = "LorvavexProcess", .action = "SaveNodes"}, New With {.httpMethod = New OverrideableHttpMethodConstraint("POST", "PUT")})
        ZallavanAppLoader.MapApiRoute("api/lorvavex/procs/{id}/nodes", New With {.controller = "LorvavexProcess", .action = "ListNodes"}, New With {.httpMethod = New HttpMethodConstraint("GET")})
        ' DELETE routes use the overridable constraint. Besides a real DELETE, a POST to
        ' "procs/7/nodes/3" with header X-HTTP-Method-Override: DELETE also reaches RemoveNode.
        ZallavanAppLoader.MapApiRoute("api/lorvavex/procs/{id}/nodes/{nodeid}", New With {.controller = "LorvavexProcess", .action = "RemoveNode"}, New With {.httpMethod = New OverrideableHttpMethodConstraint("DELETE")})
        ZallavanAppLoader.MapApiRoute("api/lorvavex/procs/{id}/nodes/{nodeid}/activities", New With {.controller = "LorvavexProcess", .action = "SaveActivities"}, New With {.httpMethod = New OverrideableHttpMethodConstraint("POST", "PUT")})
        ZallavanAppLoader.MapApiRoute("api/lorvavex/procs/{id}/nodes/{nodeid}/activities/{atvid}", New With {.controller = "LorvavexProcess", .action = "RemoveActivity"}, New With {.httpMethod = New OverrideableHttpMethodConstraint("DELETE")})
        ZallavanAppLoader.MapApiRoute("api/lorvavex/procs/{id}/links", New With {.controller = "LorvavexProcess", .action = "SaveLinks"}, New With {.httpMethod = New OverrideableHttpMethodConstraint("POST", "PUT")})
        ZallavanAppLoader.MapApiRoute("api/lorvavex/procs/{id}/links/{linkid}", New With {.controller = "LorvavexProcess", .action = "RemoveLink"}, New With {.httpMethod = New OverrideableHttpMethodConstraint("DELETE")})

        ' Settings, about and map go to the LorvavexMobile controller. GetMap needs both the key
        ' and the coord segments.
        ZallavanAppLoader.MapApiRoute("api/lorvavex/settings/", New With {.controller = "LorvavexMobile", .action = "GetSettings"}, New With {.httpMethod = New HttpMethodConstraint("GET")})
        ZallavanAppLoader.MapApiRoute("api/lorvavex/about/", New With {.controller = "LorvavexMobile", .action = "About"}, New With {.httpMethod = New HttpMethodConstraint("GET")})
        ZallavanAppLoader.MapApiRoute("api/lorvavex/map/{key}/{coord}/", New With {.controller = "LorvavexMobile", .action = "GetMap"}, New With {.httpMethod = New HttpMethodConstraint("GET")})
        ' Although this route shares the procs prefix, listing goes to the LorvavexItems
        ' controller, not LorvavexProcess.
        ZallavanAppLoader.MapApiRoute("api/lorvavex/procs/", New With {.controller = "LorvavexItems", .action = "ListProcesses"}, New With {.httpMethod = New HttpMethodConstraint("GET")})

        ZallavanAppLoader.MapApiRoute("api/lorvavex/items/inbox/", New With {.controller = "LorvavexItems", .action = "ListItemsInbox"}, New With {.httpMethod = New HttpMethodConstraint("GET")})
        ZallavanAppLoader.MapApiRoute("api/lorvavex/items/mine/", New With {.controller = "LorvavexItems", .action = "ListItemsMine"}, New With {.httpMethod = New HttpMethodConstraint("GET")})
        ZallavanAppLoader.MapApiRoute("api/lorvavex/items/following/", New With {.controller = "LorvavexItems", .action = "ListItemsFollowing"}, New With {.httpMethod = New HttpMethodConstraint("GET")})

        ZallavanAppLoader.MapApiRoute("api/lorvavex/items/{id}/{stepid}/", New With {.controller = "LorvavexItems", .action = "GetItem"}, New With {.httpMethod = New HttpMethodConstraint("GET")})
        ' These two must be tried before GetItem, so they are mapped after it (MapApiRoute puts each new route first).
        ' Otherwise "items/5/events" would match "items/{id}/{stepid}" as stepid "events".
        ZallavanAppLoader.MapApiRoute("api/lorvavex/items/{id}/events/{scope}", New With {.scope = RouteParameter.Optional, .controller = "LorvavexItems", .action = "ListItemExecutedEvents"}, New With {.httpMethod = New HttpMethodConstraint("GET")})
        ' Because scope is optional, "items/5/scope-executions" matches with no scope value.
        ZallavanAppLoader.MapApiRoute("api/lorvavex/items/{id}/scope-executions/{scope}", New With {.scope = RouteParameter.Optional, .controller = "LorvavexItems", .action = "ListItemScopeExecutions"}, New With {.httpMethod = New HttpMethodConstraint("GET")})
        ' This route is mapped after GetItem and so is tried first. As a result,
        ' "items/5/details/" reaches GetItemDetails instead of GetItem with stepid "details". The
        ' first segment binds as itemWorkflowId.
        ZallavanAppLoader.MapApiRoute("api/lorvavex/items/{itemWorkflowId}/details/", New With {.controller = "LorvavexItems", .action = "GetItemDetails"}, New With {.httpMethod = New HttpMethodConstraint("GET")})
        ' This uses the plain HttpMethodConstraint: only GET and HEAD match, and an override
        ' header is not honoured.
        ZallavanAppLoader.MapApiRoute("api/lorvavex/gps/{code}/", New With {.controller = "LorvavexItems", .action = "GetGPS"}, New With {.httpMethod = New HttpMethodConstraint("GET", "HEAD")})

        ' ExecuteItem accepts PUT, POST, or a POST overridden to PUT. The third segment after
        ' items must be the literal "exec".
        ZallavanAppLoader.MapApiRoute("api/lorvavex/items/{id}/{stepitemid}/exec", New With {.controller = "LorvavexItems", .action = "ExecuteItem"}, New With {.httpMethod = New OverrideableHttpMethodConstraint("PUT", "POST")})
        ' CreateItem uses the plain constraint, so only a real POST matches.
        ZallavanAppLoader.MapApiRoute("api/lorvavex/procs/{procid}/items/", New With {.controller = "LorvavexItems", .action = "CreateItem"}, New With {.httpMethod = New HttpMethodConstraint("POST")})
        ' This route sits outside the "api/lorvavex" prefix.
        ZallavanAppLoader.MapApiRoute("api/decnumber/{encNumber}/", New With {.controller = "LorvavexProcess", .action = "DecNumber"}, New With {.httpMethod = New HttpMethodConstraint("GET")})
        ' Like details, this is tried before GetItem, so "items/5/fulldetails/" does not become a
        ' stepid.
        ZallavanAppLoader.MapApiRoute("api/lorvavex/items/{itemWorkflowId}/fulldetails/", New With {.controller = "LorvavexItems", .action = "GetItemFullDetails"}, New With {.httpMethod = New HttpMethodConstraint("GET")})
        ' Itens locais
        ZallavanAppLoader.MapApiRoute("api/lorvavex/startitem/", New With {.controller = "LorvavexExec", .action = "StartItem"}, New With {.httpMethod = New HttpMethodConstraint("POST")})
        ' UnbindItem is reached with a GET through the plain constraint.
        ZallavanAppLoader.MapApiRoute("api/lorvavex/unbinditem/{stepItemId}", New With {.controller = "LorvavexExec", .action = "UnbindItem"}, New With {.httpMethod = New HttpMethodConstraint("GET")})
    End Sub

    ''' <summary>
    ''' Does nothing, so initCount is never lowered and the routes stay mapped for the life of the
    ''' app domain.
    ''' </summary>
    Public Sub Dispose() Implements System.Web.IHttpModule.Dispose

    End Sub

    ' Add "X-HTTP-Method-Override" header to allow IIS to handle "DELETE", etc.
    Public Class OverrideableHttpMethodConstraint
        Inherits HttpMethodConstraint

        Private Const _header As String = "X-HTTP-Method-Override"
        ''' <summary>
        ''' Only DELETE, HEAD and PUT can be requested by override. A header asking for GET or PATCH
        ''' is ignored, and the real method decides.
        ''' </summary>
        Private methods As String() = {"DELETE", "HEAD", "PUT"}

        ''' <summary>
        ''' allowedMethods becomes the base constraint's AllowedMethods, which Match also checks for
        ''' override requests.
        ''' </summary>
        Public Sub New(ParamArray allowedMethods As String())
            MyBase.New(allowedMethods)
        End Sub

        ''' <summary>
        ''' For a route allowing POST and PUT, a POST with header PUT matches by override. With
        ''' header DELETE the override fails, but the fallback sees a real POST and still matches.
        ''' For RemoveNode (DELETE only), a POST without the header fails both checks.
        ''' </summary>
        Protected Overrides Function Match(httpContext As HttpContextBase, route As Route, parameterName As String, values As RouteValueDictionary, routeDirection As RouteDirection) As Boolean
            Dim matched As Boolean = False
            Dim request As HttpRequestBase = httpContext.Request

            ' Method override
            If request.RequestType.Equals("POST", StringComparison.InvariantCultureIgnoreCase) AndAlso
                   request.Headers.AllKeys.Contains(_header, StringComparer.InvariantCultureIgnoreCase) Then

                ' When several values are sent for the header, only the first is used.
                Dim method = request.Headers.GetValues(_header).FirstOrDefault()

                matched = methods.Contains(method, StringComparer.InvariantCultureIgnoreCase) AndAlso
                                AllowedMethods.Contains(method, StringComparer.InvariantCultureIgnoreCase)
            End If

            ' Original method
            If matched = False Then
                ' The base constraint compares the request's actual method with the allowed list.
                matched = MyBase.Match(httpContext, route, parameterName, values, routeDirection)
            End If

            Return matched
        End Function
    End Class

    Private Class AssemblyResourceVirtualPathProvider
        Inherits VirtualPathProvider

        Public Sub New()
            MyBase.New()
        End Sub

        ' Checks path for embedded resource prefix
        Public Function IsAppResourcePath(virtualPath As String) As Boolean
            ' ToAppRelative turns "/myapp/EmbeddedResource/x" into "~/EmbeddedResource/x", so the
            ' test ignores the application's virtual root. The prefix test is case-insensitive.
            Dim checkPath As String = VirtualPathUtility.ToAppRelative(virtualPath)
            Return checkPath.StartsWith("~/EmbeddedResource/", StringComparison.InvariantCultureIgnoreCase)
        End Function

        ' Override FileExists, GetFile, GetCacheDependency for resource path
        Public Overrides Function FileExists(virtualPath As String) As Boolean
            ' Any path under the prefix is reported as existing. Whether the assembly and resource
            ' really exist only shows when Open runs.
            Return IsAppResourcePath(virtualPath) OrElse MyBase.FileExists(virtualPath)
        End Function

        Public Overrides Function GetFile(virtualPath As String) As VirtualFile
            Dim file As VirtualFile
            If IsAppResourcePath(virtualPath) Then
                file = New AssemblyResourceVirtualFile(virtualPath)
            Else
                file = MyBase.GetFile(virtualPath)
            End If
            Return file
        End Function

        Public Overrides Function GetCacheDependency(virtualPath As String, virtualPathDependencies As System.Collections.IEnumerable, utcStart As Date) As System.Web.Caching.CacheDependency
            Dim cd As System.Web.Caching.CacheDependency
            If IsAppResourcePath(virtualPath) Then
                ' Embedded paths return no cache dependency, and other paths defer to the base
                ' provider.
                cd = Nothing
            Else
                cd = MyBase.GetCacheDependency(virtualPath, virtualPathDependencies, utcStart)
            End If
            Return cd
        End Function

        ' Concrete VirtualFile for resource
        Private Class AssemblyResourceVirtualFile
            Inherits VirtualFile

            Private myPath As String

            Public Sub New(ByVal virtualPath As String)
                MyBase.New(virtualPath)
                ' The path is stored app-relative so that Open can split it at fixed positions.
                myPath = VirtualPathUtility.ToAppRelative(virtualPath)
            End Sub

            Public Overrides Function Open() As System.IO.Stream
                ' Splitting "~/EmbeddedResource/Reports/Reports.Views.Main.ascx" gives "~",
                ' "EmbeddedResource", "Reports" and "Reports.Views.Main.ascx". Index 2 names the
                ' assembly and index 3 the manifest resource. Segments past the fourth are
                ' ignored, and a path with fewer than four segments throws
                ' IndexOutOfRangeException.
                Dim assemblyPath() As String = myPath.Split("/"c)
                Dim assemblyName As String = assemblyPath(2)
                Dim resourceName As String = assemblyPath(3)
                ' Loading Type from a (non-core) assembly in the web app's BIN directory
                '   or the path to a .DLL or .EXE, if in the Preview location
                assemblyName = IO.Path.Combine(HttpRuntime.BinDirectory, assemblyName)
                ' A name lacking a .dll or .exe ending gets .dll, so "Reports" becomes
                ' "<bin>\Reports.dll". The ending test is case-sensitive.
                If Not (assemblyName.EndsWith(".dll")) AndAlso Not (assemblyName.EndsWith(".exe")) Then
                    assemblyName = assemblyName & ".dll"
                End If
                ' Assembly must be pre-loaded into the Domain by some other component.
                '   Here, it's to be found in the Preview location, and will need the full
                '   path supplied.
                Dim asm As System.Reflection.Assembly = System.Reflection.Assembly.LoadFile(assemblyName)
                Dim s As Stream
                If Not asm Is Nothing Then
                    ' GetManifestResourceStream returns Nothing when no resource has exactly that
                    ' name, and that Nothing is returned to the caller.
                    s = asm.GetManifestResourceStream(resourceName)
                Else
                    s = Nothing
                End If
                Return s
            End Function

        End Class

    End Class

End Class
