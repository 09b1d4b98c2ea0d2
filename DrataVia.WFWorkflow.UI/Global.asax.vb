' Configures the web application at start-up. The inherited start-up runs first, then a
' case-insensitive virtual path provider, the TLS protocol flags, the attribute-routed APIs and
' the MVC and page routes are registered. A setting can also swap the stock JSON value provider
' for a custom one. Each request renews the license before the base begin-request handling runs. A
' component-editor factory subclass maps a selected index to a watermark text.
Imports System.Web.Http
Imports System.Web.Mvc
Imports System.Web.Routing
Imports System.Web
Imports System.Net
Imports DrataVia.ValdaRex.PortalCore

''' <summary>
''' Starts the attribute-routing setup for the APIs; the application's OnStart calls it.
''' </summary>
Public Class LoadAPI
    Public Sub Load()
        Lorvavex.APIs.AttributeRoutingHttpConfig.Start()
    End Sub
End Class

Public Class ComponentEditorFactory
    Inherits DrataVia.WFWorkflow.Services.UI.ComponentEditorFactory
    ''' <summary>
    ''' Maps the selected value to a watermark: 0 and 4 or 5 give glossary texts, 1 or 2 a time
    ''' pattern, 3 or 6 "dd", and any other value an empty string; e.g. 5 returns the "msgdayhour"
    ''' glossary text.
    ''' </summary>
    Friend Function GetWatermark(selectedValue As Integer) As String
        Select selectedValue
            Case 0
                Return Services.MngGlossary.GetText("dateformat")
            Case 1, 2
                Return "hh:mm:ss"
            Case 3, 6
                Return "dd"
            Case 4, 5
                Return Services.MngGlossary.GetText("msgdayhour")
            Case Else
                Return ""
        End Select
    End Function
End Class

Public Class Global_asax
    Inherits ValdaRex.UI.Global_asax

    ''' <summary>
    ''' The base start-up runs before anything here, so the providers and routes below are added on
    ''' top of what it sets up.
    ''' </summary>
    Protected Overrides Sub OnStart(sender As Object, e As System.EventArgs)
        MyBase.OnStart(sender, e)
        System.Web.Hosting.HostingEnvironment.RegisterVirtualPathProvider(New CaseInsensitivePathProvider())
        RedefineRequestProtocolSecurityLevels()
        ' Attribute routes are registered before RegisterRoutes adds the conventional ones.
        Call New LoadAPI().Load()
        RegisterRoutes(RouteTable.Routes)

        ' When the setting is on, the stock JsonValueProviderFactory is removed before the custom
        ' one is added, so the two are not in the factory list at the same time. FirstOrDefault
        ' yields Nothing when none is registered, hence the check before Remove.
        If Library.Settings.GetSetting("Lorvavex.SetMaxJsonSize", False) Then
            Dim oldJsonValueProvider = _
                (From factory In ValueProviderFactories.Factories
                 Where TypeOf factory Is JsonValueProviderFactory _
                 Select TryCast(factory, JsonValueProviderFactory) _
                 ).FirstOrDefault()
            If oldJsonValueProvider IsNot Nothing Then
                ValueProviderFactories.Factories.Remove(oldJsonValueProvider)
            End If
            ValueProviderFactories.Factories.Add(New Services.CustomJsonValueProviderFactory())
        End If
    End Sub

    Public Sub RegisterRoutes(routes As RouteCollection)
        ' With RouteExistingFiles False, requests for files that exist on disk skip routing.
        routes.RouteExistingFiles = False

        ' The .aspx, .ashx and .axd paths, with or without trailing path info, stay with their own
        ' handlers instead of MVC; e.g. "/a/Page.aspx/extra" matches the first pattern.
        routes.IgnoreRoute("{*allaspx}", New With {.allaspx = ".*\.aspx(/.*)?"})
        routes.IgnoreRoute("{*allashx}", New With {.allashx = ".*\.ashx(/.*)?"})
        routes.IgnoreRoute("{*allaxd}", New With {.allaxd = ".*\.axd(/.*)?"})
        ' The empty URL is ignored, so a request for the site root is not sent to the Default
        ' route below.
        routes.IgnoreRoute("")

        ' Matches POST requests only.
        routes.MapRoute( _
            "StartItem", _
            "LorvavexServices/StartItem", _
            New With {.controller = "LorvavexServices", .action = "StartItem"}, _
            New With {.httpMethod = New HttpMethodConstraint("POST")} _
        )
        ' {code} has no default, so the path without a code segment does not match this route.
        routes.MapRoute( _
            "ProcessItem", _
            "LorvavexServices/ProcessItem/{code}", _
            New With {.controller = "LorvavexServices", .action = "ProcessItem"} _
        )
        routes.MapRoute( _
            "SearchIdentity", _
            "LorvavexServices/SearchIdentity", _
            New With {.controller = "LorvavexServices", .action = "SearchIdentity"} _
        )

        'Incluso para o editor de arvores
        routes.MapRoute(
                "SaveNode",
                "LorvavexServices/Node/{processId}",
                New With {.controller = "LorvavexServices", .action = "Node"},
                New With {.httpMethod = New HttpMethodConstraint("POST")}
        )

        ' Like SaveNode, these tree-editor routes take a processId segment and match POST only.
        routes.MapRoute(
                "RemoveLink",
                "LorvavexServices/RemoveLink/{processId}",
                New With {.controller = "LorvavexServices", .action = "RemoveLink"},
               New With {.httpMethod = New HttpMethodConstraint("POST")}
        )

        routes.MapRoute(
                "SaveNodeLink",
                "LorvavexServices/Link/{processId}",
                New With {.controller = "LorvavexServices", .action = "Link"},
                New With {.httpMethod = New HttpMethodConstraint("POST")}
        )


        ' The mobile app's start page (the manifest's start_url, the service worker's scope): a content page on
        ' PWA.Master.
        routes.MapPageRoute("mobile", "mobile", "~/WFContent/Modules/WFWorkflow/PWA.aspx")

        ' Routes are tried in order. This catch-all must stay last, or it would capture the
        ' LorvavexServices paths above.
        routes.MapRoute( _
            "Default", _
            "{controller}/{action}/{id}", _
            New With {.controller = "Home", .action = "Index", .id = UrlParameter.Optional} _
        )
    End Sub

    ''' <summary>
    ''' The license is renewed on every request, before the base begin-request handler runs.
    ''' </summary>
    Private Sub Global_asax_BeginRequest(sender As Object, e As EventArgs) Handles Me.BeginRequest
        Services.Configuration.License.Renew()
        MyBase.Application_BeginRequest(sender, e)
    End Sub

    Private Sub RedefineRequestProtocolSecurityLevels()
        ' The OR adds TLS 1.1 and 1.2 while keeping whatever protocols were already enabled. The
        ' AND NOT then clears only the SSL 3 bit, so SSL 3 ends up off even if it was set before.
        ServicePointManager.SecurityProtocol = ServicePointManager.SecurityProtocol Or _
             SecurityProtocolType.Tls11 Or _
            SecurityProtocolType.Tls12

        ServicePointManager.SecurityProtocol = ServicePointManager.SecurityProtocol And (Not SecurityProtocolType.Ssl3)
    End Sub
End Class
