' An HTTP module that registers itself at startup and, on its first Init, configures global Web
' API and routing. PreStart registers the type; ASP.NET may then create one module instance for
' each HttpApplication, so the shared initCount under _lock limits configuration to the first
' Init. Configuration adds a method-override handler, camelCase JSON, an image body reader, an
' access-tracking filter, a controller resolver and a GET route for the auth token action. Routes
' added through MapApiRoute go to the front of the shared route table.
Imports System.Web
Imports System.Web.Http
Imports System.Web.Http.Filters
Imports System.Web.Routing
Imports System.Collections.Generic
Imports System.Web.Caching
Imports System.Threading
Imports System.Threading.Tasks
Imports System.IO
Imports System.Drawing
Imports System.Net.Http
Imports DrataVia.Monitoring
Imports DrataVia.AccessManagement
Imports DrataVia.Library
Imports System.Xml.Linq
Imports Newtonsoft.Json.Serialization
Imports System.Net.Http.Formatting

Public Class ZallavanAppLoader
    Implements IHttpModule

    Private Shared _lock As New Object
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Registers the module only inside a hosted environment and only while no Init has run; any
    ''' exception is caught.
    ''' </summary>
    Public Shared Sub PreStart()
        ' Register this module
        Try
            If initCount = 0 AndAlso (Hosting.HostingEnvironment.IsHosted) Then
                Microsoft.Web.Infrastructure.DynamicModuleHelper.DynamicModuleUtility.RegisterModule(GetType(ZallavanAppLoader))
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Shared across all module instances and counts every Init call; only the call that raises it
    ''' to 1 configures.
    ''' </summary>
    Private Shared initCount As Integer = 0

    Public Sub Init(ByVal context As HttpApplication) Implements IHttpModule.Init
        ' It should normally not be possible for multiple threads to be initializing the same module
        ' concurrently, but it is better to be safe about this. "lock" has very low overhead in the
        ' uncontested (loading) case and (if this method is called repeatedly) subsequent calls will
        ' be faithfully uncontested.
        SyncLock _lock
            initCount += 1
            If initCount = 1 Then
                ConfigureApi()
                RegisterRoutes()
            End If
        End SyncLock
    End Sub

    Private Sub ConfigureApi()
        Dim config As HttpConfiguration = GlobalConfiguration.Configuration

        ' Runs before controller selection, so the rewritten method is the one used to pick the
        ' action.
        config.MessageHandlers.Add(New MethodOverrideHandler())

        'Adding support for formatting camel case on API results and properties 2014.01.31
        Dim jsonFormatter As JsonMediaTypeFormatter = config.Formatters.OfType(Of JsonMediaTypeFormatter)().FirstOrDefault()
        If jsonFormatter IsNot Nothing Then
            jsonFormatter.SerializerSettings.ContractResolver = New CamelCasePropertyNamesContractResolver()
        End If

        ' Inserted at index 0 so it is consulted ahead of the other formatters for its image media
        ' types; the check prevents a second copy.
        If config.Formatters.Where(Function(f) TypeOf f Is ImageFormatter).Select(Function(f) f).FirstOrDefault() Is Nothing Then
            config.Formatters.Insert(0, New ImageFormatter())
        End If

        ' Global filter, so it runs after every action.
        config.Filters.Add(New UserTracker())

        ' Mono can't load the types whose parents are ASP.NET health-monitoring events: the controller
        ' search passes over them.
        config.Services.Replace(GetType(Dispatcher.IHttpControllerTypeResolver), New Dispatcher.DefaultHttpControllerTypeResolver(AddressOf IsLoadableController))
    End Sub

    ''' <summary>
    ''' Accepts public, concrete classes that implement IHttpController and whose names end in
    ''' "Controller" in any case. A TypeLoadException yields False, so discovery skips that type
    ''' instead of failing.
    ''' </summary>
    Public Shared Function IsLoadableController(t As Type) As Boolean
        Try
            Return t IsNot Nothing AndAlso t.IsClass AndAlso t.IsVisible AndAlso Not t.IsAbstract AndAlso
                GetType(Controllers.IHttpController).IsAssignableFrom(t) AndAlso t.Name.EndsWith("Controller", StringComparison.OrdinalIgnoreCase)
        Catch ex As TypeLoadException
            Return False
        End Try
    End Function

    Private Sub RegisterRoutes()
        MapApiRoute(
            "api/auth", New With {.controller = "nammaauth", .action = "Token"},
            New With {.httpMethod = New HttpMethodConstraint("GET")}
        )
    End Sub

    Public Shared Sub MapApiRoute(url As String, defaults As Object)
        MapApiRoute(url, defaults, Nothing)
    End Sub

    Public Shared Function ApiUrl(relative As String) As String
        ' A blank setting falls back to "/". For example, the prefix "/app" becomes "/app/", then
        ' "/app/api/", and with relative "users" the result is "/app/api/users".
        Dim prefix As String = Settings.GetSetting(Of String)("WF.Api.Prefix", "/")
        If String.IsNullOrWhiteSpace(prefix) Then prefix = "/"
        Return VirtualPathUtility.Combine(VirtualPathUtility.Combine(VirtualPathUtility.AppendTrailingSlash(prefix), "api/"), relative)
    End Function
    ''' <summary>
    ''' Each route gets a new GUID as its name, so repeated URLs do not clash. Moving the route to
    ''' index 0 means it is matched before existing routes, and a later call ends up ahead of an
    ''' earlier one.
    ''' </summary>
    Public Shared Sub MapApiRoute(url As String, defaults As Object, constraints As Object)
        With RouteTable.Routes
            Dim r = RouteCollectionExtensions.MapHttpRoute(
                RouteTable.Routes,
                Guid.NewGuid().ToString(),
                url,
                defaults,
                constraints
            )
            .Remove(r)
            .Insert(0, r)
        End With
    End Sub




    ''' <summary>
    ''' When the tracking setting is on and a current user exists, builds an XML access record for
    ''' the request URI and raises it as an access event. Any exception is caught, so tracking does
    ''' not change the action's outcome.
    ''' </summary>
    Private Class UserTracker
        Inherits System.Web.Http.Filters.ActionFilterAttribute

        Public Overrides Sub OnActionExecuted(actionContext As HttpActionExecutedContext)
            Try
                If Settings.GetSetting(Of Boolean)("WFFramework.EnableAPITracking", False) Then
                    Dim user As DrataVia.Objects.Interfaces.IUserInfo = AdvancedManagement.UserInfoManager.CurrentUser

                    If user IsNot Nothing Then
                        Dim userIP As String
                        If System.Web.HttpContext.Current IsNot Nothing AndAlso System.Web.HttpContext.Current.Request IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(System.Web.HttpContext.Current.Request.UserHostAddress) Then
                            userIP = System.Web.HttpContext.Current.Request.UserHostAddress
                        Else
                            ' Used when there is no current request or it has no host address.
                            userIP = "127.0.0.1"
                        End If

                        Dim ac = New XElement("Tracking",
                                                New XElement("Id", 0),
                                                New XElement("PageAlias", actionContext.Request.RequestUri.ToString()),
                                                New XElement("PageId", 0),
                                                New XElement("AreaName", "Home"),
                                                New XElement("AreaId", 1),
                                                New XElement("PortalName", "API"),
                                                New XElement("PortalId", user.Owner),
                                                New XElement("Username", user.FullName),
                                                New XElement("UserId", user.Id),
                                                New XElement("UserIP", userIP),
                                                New XElement("MenuItemId", 0),
                                                New XElement("MenuPath"),
                                                New XElement("TimeStamp", Now.ToString("o")))

                        Events.Raise(Monitoring.EventTypes.Access, "Access Tracking", ac.ToString(), Monitoring.EventCodes.AccessTracking, ac)
                    End If
                End If
            Catch ex As Exception
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' Read-only formatter for JPEG and PNG bodies; CanWriteType is False, so it plays no part in
    ''' responses.
    ''' </summary>
    Private Class ImageFormatter
        Inherits MediaTypeFormatter

        Private jpeg As String = "image/jpeg"
        Private jpg As String = "image/jpg"
        Private png As String = "image/png"

        Public Sub New()
            SupportedMediaTypes.Add(New Headers.MediaTypeHeaderValue(jpeg))
            SupportedMediaTypes.Add(New Headers.MediaTypeHeaderValue(jpg))
            SupportedMediaTypes.Add(New Headers.MediaTypeHeaderValue(png))
        End Sub

        Public Overrides Function CanReadType(ByVal type As Type) As Boolean
            Return type Is GetType(Stream) OrElse type Is GetType(Image)
        End Function

        Public Overrides Function CanWriteType(ByVal type As Type) As Boolean
            Return False
        End Function

        Public Overrides Function ReadFromStreamAsync(ByVal type As Type, ByVal readStream As Stream, ByVal content As HttpContent, ByVal formatterLogger As Net.Http.Formatting.IFormatterLogger) As Task(Of Object)
            ' Runs the synchronous decoding on a separate task.
            Return Task.Factory.StartNew(Of Object)(Function() Deserialize(type, readStream))
        End Function

        Private Function Deserialize(ByVal type As Type, ByVal stream As Stream) As Object
            If type Is GetType(Stream) Then
                Return ReadStream(stream)
            End If
            Return Deserialize(stream)
        End Function

        ''' <summary>
        ''' For example, a body of the text "QUJD" decodes to the three bytes of "ABC", while binary
        ''' image data fails the base64 decode and comes back unchanged from position 0.
        ''' </summary>
        Private Function ReadStream(ByVal stream As Stream) As Stream
            Dim raw As New MemoryStream()
            stream.CopyTo(raw)
            Try
                ' The whole body is buffered, read as base64 text and decoded into a new in-memory
                ' stream. A body that is not base64 text is returned as the raw bytes.
                Dim bytes As Byte() = Convert.FromBase64String(New StreamReader(New MemoryStream(raw.ToArray())).ReadToEnd())
                Return New MemoryStream(bytes, 0, bytes.Length)
            Catch ex As Exception
                raw.Position = 0
                Return raw
            End Try
        End Function

        Private Function Deserialize(ByVal stream As Stream) As Image
            ' Builds the Bitmap from the decoded or raw bytes, so base64 and binary image bodies
            ' both work.
            Return New Bitmap(ReadStream(stream))
        End Function
    End Class

    ''' <summary>
    ''' A POST whose first X-HTTP-Method-Override value is DELETE, HEAD or PUT, in any case, is
    ''' handled as that method. Any other value leaves the request as POST.
    ''' </summary>
    Private Class MethodOverrideHandler
        Inherits DelegatingHandler

        Private methods As String() = {"DELETE", "HEAD", "PUT"}

        Private Const _header As String = "X-HTTP-Method-Override"

        Protected Overrides Function SendAsync(ByVal request As HttpRequestMessage, ByVal cancellationToken As CancellationToken) As Task(Of HttpResponseMessage)
            If request.Method = HttpMethod.Post AndAlso request.Headers.Contains(_header) Then
                Dim method As String = request.Headers.GetValues(_header).FirstOrDefault()
                If methods.Contains(method, StringComparer.InvariantCultureIgnoreCase) Then
                    request.Method = New HttpMethod(method)
                End If
            End If

            Return MyBase.SendAsync(request, cancellationToken)
        End Function
    End Class

    Public Sub Dispose() Implements IHttpModule.Dispose
        ' Nothing to dispose; 
    End Sub
End Class
