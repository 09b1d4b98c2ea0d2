' Builds SOAP client proxies at run time from a service's WSDL and calls their operations by name
' through reflection. A constructor turns the URL into a WSDL address. LoadService fetches the
' description or reuses a cached one, LoadServiceStream compiles a VB proxy in memory into a
' shared cache keyed by the upper-cased URI, and LoadMethods lists the operations; these run in
' that order before any call. ExecuteMethod and GetMethodResultDefinition find the proxy method,
' flatten complex parameters into dotted names, apply the chosen authentication, and then invoke
' the proxy. For WS-Security they instead post a hand-built SOAP envelope and turn the response
' XML into dictionaries. The public call methods report failures through Events.Raise and the
' Exception property instead of throwing.
Imports System.Net
Imports System.Text
Imports System.Web.Services.Protocols
Imports System.Xml
Imports System.Xml.Linq
Imports Microsoft.VisualBasic
Imports System.Web.Services
Imports System.Reflection
Imports System.Web.Services.Description
Imports System.IO
Imports System.Net.Http
Imports System.CodeDom
Imports DrataVia.Monitoring
''' <summary>
''' Each instance holds one service's credentials, proxy assembly, method list and last error. The
''' compiled proxies live in the shared cache, so several instances for the same URI compile the
''' WSDL only once.
''' </summary>
Public Class WebServices

    ''' <summary>
    ''' Name of the first service in the WSDL; it is also the default proxy type name and part of
    ''' the Lorvavex setting key read by GetServiceType.
    ''' </summary>
    Private _serviceName As String
    ''' <summary>
    ''' Base64 of "username:password" in UTF-8, set only when the constructor received both values
    ''' and a non-None authentication type.
    ''' </summary>
    Private _credential As String
    Private _username As String
    Private _password As String
    Private _wsauthentication As Boolean
    ''' <summary>
    ''' Last failure seen by this instance; the public call methods reset it to Nothing on entry, so
    ''' it only describes the most recent call.
    ''' </summary>
    Private _Exception As Exception
    ''' <summary>
    ''' The compiled proxy assembly, either taken from the shared cache or produced by
    ''' LoadServiceStream.
    ''' </summary>
    Private _proxyAssembly As Assembly
    Private _Methods As List(Of String)


    ''' <summary>
    ''' Stays None unless the constructor stored credentials; LoadService and ExecuteMethod replace
    ''' None with WindowsAuthentication and keep that value in the field.
    ''' </summary>
    Private _wsAuthenticationType As WebServiceAuthenticationType
    ''' <summary>
    ''' When blank, the proxy and the fallback WSDL request keep the framework's default user agent;
    ''' CallWebService assigns it unconditionally.
    ''' </summary>
    Private _userAgent As String

    ''' <summary>
    ''' Element name of one result row, set by ProcessXml(node), ProcessXmlRecursive or from
    ''' NivelXml; GetMethodResultDefinition and GetResultDefinition use it as the wrapper tag of a
    ''' LIST definition.
    ''' </summary>
    Private _nodeName As String

    ''' <summary>
    ''' Chooses how a WS-Security response is read: blank or "0" searches for rows, a value starting
    ''' with a digit gives the number of first-child steps, anything else is a row element name.
    ''' Blank is rewritten to "0" and a prefix such as "ns:" is removed in place.
    ''' </summary>
    Public Property NivelXml As String

    ''' <summary>
    ''' ExecuteMethod returns the raw result for Objects, XML text from Objects.ConvertObjectToXML
    ''' for XML, and a serialized string for Serialized.
    ''' </summary>
    Public Enum ReturnTypeDef
        Serialized
        XML
        Objects
        ' the names other callers use for the result as it comes
        DataSet = Objects
        Text = Objects
        eString = Objects
    End Enum

    ''' <summary>
    ''' None is 0, so the constructor's truth test skips credential capture for it. Later loads and
    ''' calls treat None as WindowsAuthentication.
    ''' </summary>
    Public Enum WebServiceAuthenticationType As Int16
        None
        Basic
        WindowsAuthentication
        WSSE
        ' The names the SelbeRa designer (DrataVia.SelbeRa.UI) offers: WSE 3.0 is WS-Security; Digest answers the
        ' service's Digest challenge with the user and password.
        Digest
        WSE3 = WSSE
    End Enum

    ''' <summary>
    ''' A value type: a copy read from _LoadedServices changes the cache only when it is assigned
    ''' back, as LoadMethods does. Changes made inside its dictionary or list fields are seen
    ''' through every copy.
    ''' </summary>
    Private Structure ServiceConfig
        Public ServiceAssembly As Assembly
        Public ServiceName As String
        Public MethodsList As List(Of String)
        Public Instance As Object
        ''' <summary>
        ''' Keyed by the upper-cased method name, so lookups in ExecuteMethod ignore case even
        ''' though Type.GetMethod does not.
        ''' </summary>
        Public MethodAssemblies As Dictionary(Of String, MethodInfo)
    End Structure
    ''' <summary>
    ''' Shared by every instance in the AppDomain, created by the first compile and guarded by
    ''' _loadLock. Entries are never removed, so a changed WSDL at the same URI keeps its old proxy
    ''' until the process restarts.
    ''' </summary>
    Private Shared _LoadedServices As Dictionary(Of String, ServiceConfig)
    ''' <summary>
    ''' Cache key for this instance: the full WSDL URI upper-cased, so addresses differing only in
    ''' letter case share one entry.
    ''' </summary>
    Private _CurrentURI As String
    ''' <summary>
    ''' Serializes cache lookups, WSDL fetches and compiles across all instances, so two instances
    ''' for one URI cannot both compile and then collide on Dictionary.Add.
    ''' </summary>
    Private Shared _loadLock As New Object


    ''' <summary>
    ''' Types HasObjectParameter treats as plain values alongside primitives; any other parameter
    ''' type starts the dotted-name flattening in the call methods.
    ''' </summary>
    Private Shared SimpleTypes() As Type = New Type() {GetType(String), GetType(Decimal), GetType(DateTime), GetType(DateTimeOffset), GetType(TimeSpan), GetType(Guid)}

    ''' <summary>
    ''' Anonymous form: credentials stay Nothing and the authentication type is None, which loading
    ''' later turns into WindowsAuthentication.
    ''' </summary>
    Public Sub New(uri As String, Optional userAgent As String = "")
        Me.New(uri, Nothing, Nothing, Nothing, userAgent)
    End Sub

    ''' <summary>
    ''' Credentials are kept only when both username and password are non-null; otherwise the type
    ''' stays None whatever was requested.
    ''' </summary>
    Public Sub New(uri As String, username As String, password As String, wsAuthenticationType As WebServiceAuthenticationType, Optional userAgent As String = "")
        Trace.Write($"WebService.Constructor Start : {uri}")

        'Define the basic uri request
        Dim queryChar As String = If(uri.Contains("?"), "&", "?")
        ' A nonzero enum value counts as True, so every type except None tries to store
        ' credentials.
        If wsAuthenticationType Then
            If Not username Is Nothing AndAlso Not password Is Nothing Then
                _username = username
                _password = password
                _credential = Convert.ToBase64String(UTF8Encoding.UTF8.GetBytes($"{_username}:{_password}"))
                _wsAuthenticationType = wsAuthenticationType
            End If
        End If

        ' Matches an http or https URL whose query already names WSDL or SINGLEWSDL as a word,
        ' ignoring case. If the URL does not match, ".svc" addresses get singleWsdl and others
        ' WSDL, joined with "&" when a query exists, so "Orders.asmx" becomes "Orders.asmx?WSDL"
        ' and "Orders.svc" becomes "Orders.svc?singleWsdl".
        Dim wsdlChecker As String = "(?is)^http(s){0,1}://[\w]{2,}.+\?.*(?:\b(?<wsdl>(?:WSDL|SINGLEWSDL))\b)"
        If Not System.Text.RegularExpressions.Regex.IsMatch(uri, wsdlChecker) Then
            If uri.ToUpperInvariant.EndsWith(".SVC") Then
                uri += $"{queryChar}singleWsdl"
            Else
                uri += $"{queryChar}WSDL"
            End If
        End If
        _userAgent = userAgent

        ' An invalid URI throws here, outside LoadService's handler, so the constructor itself
        ' fails.
        Dim uriInfo As New Uri(uri)
        ' LoadService must fill the cache and _CurrentURI before LoadMethods reads the entry under
        ' that key.
        LoadService(uriInfo)
        LoadMethods()
        Trace.Write($"WebService.Constructor End : {uri}")
    End Sub

    ''' <summary>
    ''' Builds the proxy from a WSDL stream already in hand; the endpoint serves as cache key and as
    ''' the base for resolving schema includes. No credentials are set on this path.
    ''' </summary>
    Friend Sub New(wsdl As Stream, endpoint As String)
        Trace.Write($"WebService.Constructor Start : wsdl stream, {endpoint}")
        LoadService(wsdl, New Uri(endpoint))
        LoadMethods()
        Trace.Write($"WebService.Constructor End : wsdl stream, {endpoint}")
    End Sub

    Public ReadOnly Property ServiceName As String
        Get
            Return _serviceName
        End Get
    End Property

    ''' <summary>
    ''' Returns the same list object stored in the shared cache, so changing it changes what every
    ''' instance for the same URI sees.
    ''' </summary>
    Public ReadOnly Property Methods As List(Of String)
        Get
            Return _Methods
        End Get
    End Property

    ''' <summary>
    ''' Nothing after a successful call; set when loading or a public call failed, since those paths
    ''' report failures here instead of throwing.
    ''' </summary>
    Public ReadOnly Property Exception As Exception
        Get
            Return _Exception
        End Get
    End Property

    ''' <summary>
    ''' Reads the WSDL, fetches the schemas it includes, imports it as client code, compiles VB
    ''' source in memory and caches the assembly under _CurrentURI. The caller holds _loadLock and
    ''' has already checked that the key is absent.
    ''' </summary>
    Private Sub LoadServiceStream(wsdlStream As IO.Stream, UriInfo As Uri)
        Dim WSDLdefinition As ServiceDescription = ServiceDescription.Read(wsdlStream)
        ' Only the first service element is used; a WSDL with no service element throws here.
        _serviceName = WSDLdefinition.Services(0).Name

        Dim serviceSchema As New ServiceDescriptionImporter()
        serviceSchema.AddServiceDescription(WSDLdefinition, String.Empty, String.Empty)
        serviceSchema.Style = ServiceDescriptionImportStyle.Client
        serviceSchema.CodeGenerationOptions = Xml.Serialization.CodeGenerationOptions.GenerateProperties

        ' Resolve all the includes
        For Each schema As Xml.Schema.XmlSchema In WSDLdefinition.Types.Schemas
            ' Schemas imported or included by the WSDL are fetched so the importer can resolve
            ' their types. A schemaLocation such as "types.xsd" is resolved relative to the WSDL
            ' URI.
            For Each objInclude In schema.Includes
                Dim extensionParam As Xml.Schema.XmlSchemaExternal = TryCast(objInclude, Xml.Schema.XmlSchemaExternal)
                If Not extensionParam Is Nothing Then
                    ' ServicePointManager is process-wide, so this callback applies to every HTTPS
                    ' request the process makes from now on, not only this fetch.
                    ServicePointManager.ServerCertificateValidationCallback = New Net.Security.RemoteCertificateValidationCallback(AddressOf SSLResult)
                    Dim webClient As WebRequest = WebRequest.Create(New Uri(UriInfo, extensionParam.SchemaLocation))
                    webClient = GetWebServiceCredentials(webClient, _wsAuthenticationType)

                    ' A failure to fetch an include is not caught here and aborts the whole load
                    ' through LoadService's handler. Only a schema that fails to parse is logged
                    ' as a warning and skipped.
                    Using xsdStream As IO.Stream = webClient.GetResponse().GetResponseStream()
                        Try
                            serviceSchema.Schemas.Add(Xml.Schema.XmlSchema.Read(xsdStream, Nothing))
                        Catch ex As Exception
                            Events.Raise(EventTypes.Warning, $"Library.WebServices.LoadServiceStream ()", ex.ToString, EventCodes.WebServicesError, Nothing)
                        End Try
                    End Using
                End If
            Next
        Next
        ' The namespace has no name, so generated proxy types sit in the global namespace and
        ' GetServiceType can find them by the bare service name.
        Dim service As New CodeNamespace()
        Dim generatedCode As New CodeCompileUnit()
        generatedCode.Namespaces.Add(service)

        ' Tries the SOAP 1.2 binding first and falls back to SOAP 1.1 when that yields no code or
        ' no methods. If both fail, the throw below ends the load.
        serviceSchema.ProtocolName = "Soap12"
        Dim Warnings As ServiceDescriptionImportWarnings = serviceSchema.Import(service, generatedCode)
        If Warnings = ServiceDescriptionImportWarnings.NoCodeGenerated OrElse Warnings = ServiceDescriptionImportWarnings.NoMethodsGenerated Then
            serviceSchema.ProtocolName = "Soap"
            Warnings = serviceSchema.Import(service, generatedCode)
        End If

        If Warnings = ServiceDescriptionImportWarnings.NoCodeGenerated OrElse Warnings = ServiceDescriptionImportWarnings.NoMethodsGenerated Then
            Throw New Exception("Methods not found for webservice called from : " + UriInfo.ToString())
        End If

        ' Creates the service assembly
        ' Generation of proxy class for .net
        Dim writer As New StringWriter(System.Globalization.CultureInfo.CurrentCulture)
        ' The proxy is generated as VB source from the CodeDom tree and compiled by the same
        ' provider.
        Dim codeProvider As New VBCodeProvider()
        codeProvider.GenerateCodeFromNamespace(service, writer, Nothing)

        ' Compiles proxy class
        Dim parms As New System.CodeDom.Compiler.CompilerParameters(New String() {"System.dll", "System.Xml.dll", "System.Web.Services.dll", "System.Data.dll"})
        parms.GenerateExecutable = False
        ' The assembly is loaded straight into memory and no file is written; it stays loaded for
        ' the lifetime of the AppDomain.
        parms.GenerateInMemory = True
        parms.TreatWarningsAsErrors = False
        parms.WarningLevel = 4
        Dim results As New System.CodeDom.Compiler.CompilerResults(Nothing)
        results = codeProvider.CompileAssemblyFromSource(parms, writer.ToString)
        _proxyAssembly = results.CompiledAssembly
        If _LoadedServices Is Nothing Then _LoadedServices = New Dictionary(Of String, ServiceConfig)
        ' The method list, instance and method map are added to this entry later by LoadMethods
        ' and ExecuteMethod.
        _LoadedServices.Add(_CurrentURI, New ServiceConfig With {.ServiceAssembly = _proxyAssembly, .ServiceName = _serviceName})
    End Sub

    ''' <summary>
    ''' Sets credentials on a plain WebRequest used for WSDL and schema downloads and returns the
    ''' same request. WSSE and None leave it untouched, because WS-Security credentials travel
    ''' inside the SOAP envelope and not with the HTTP request.
    ''' </summary>
    Private Function GetWebServiceCredentials(webReq As System.Net.WebRequest, authenticationType As WebServiceAuthenticationType) As System.Net.WebRequest
        Select Case authenticationType
            Case WebServiceAuthenticationType.WSSE
            Case WebServiceAuthenticationType.Basic
                ' Basic sends a ready-made Authorization header with the ASCII Base64 of
                ' "user:password" and also sets NetworkCredential, so the first request is already
                ' authenticated.
                webReq.Headers.Add("Authorization", $"Basic {System.Convert.ToBase64String(System.Text.ASCIIEncoding.ASCII.GetBytes($"{_username}:{_password}"))}")

                webReq.Credentials = New System.Net.NetworkCredential(_username, _password)
                webReq.Credentials.GetCredential(New Uri(_CurrentURI), "Basic")
                webReq.PreAuthenticate = True
            ' Uses the identity of the running process or thread for NTLM or Kerberos challenges.
            Case WebServiceAuthenticationType.WindowsAuthentication
                webReq.PreAuthenticate = True
                webReq.UseDefaultCredentials = True
            ' Digest cannot be pre-sent; the framework answers the server's challenge with these
            ' credentials.
            Case WebServiceAuthenticationType.Digest
                webReq.Credentials = New System.Net.NetworkCredential(_username, _password)
        End Select
        Return webReq
    End Function

    ''' <summary>
    ''' The cached entry wins when present, so the stream is not read at all on a hit. Load failures
    ''' are logged and kept in _Exception.
    ''' </summary>
    Private Sub LoadService(wsdlStream As IO.Stream, UriInfo As Uri)
        Try
            SyncLock _loadLock
                ' The upper-casing makes the key case-insensitive, so "Svc.asmx?wsdl" and
                ' "SVC.ASMX?WSDL" share one proxy.
                _CurrentURI = UriInfo.ToString.ToUpper
                If Not _LoadedServices Is Nothing AndAlso _LoadedServices.ContainsKey(_CurrentURI) Then
                    Dim config As ServiceConfig = _LoadedServices(_CurrentURI)
                    _proxyAssembly = config.ServiceAssembly
                    _serviceName = config.ServiceName
                    Return
                End If
                LoadServiceStream(wsdlStream, UriInfo)
            End SyncLock
        Catch ex As Exception
            Events.Raise(EventTypes.Failure, $"Library.WebServices.LoadService ({UriInfo.ToString})", ex.ToString, EventCodes.WebServicesError, Nothing)
            _Exception = ex
        End Try
    End Sub

    ''' <summary>
    ''' Downloads the WSDL under _loadLock unless the upper-cased URI is already cached; errors are
    ''' logged and stored in _Exception, not thrown.
    ''' </summary>
    Private Sub LoadService(URIInfo As Uri)
        Try
            SyncLock _loadLock
                _CurrentURI = URIInfo.ToString.ToUpper
                If Not _LoadedServices Is Nothing AndAlso _LoadedServices.ContainsKey(_CurrentURI) Then
                    Dim config As ServiceConfig = _LoadedServices(_CurrentURI)
                    _proxyAssembly = config.ServiceAssembly
                    _serviceName = config.ServiceName
                    Return
                End If

                ' Cleared only on a cache miss; a hit leaves whatever an earlier failure stored.
                _Exception = Nothing

                Dim wsdlStream As IO.Stream = Nothing
                ' Get the WSDL definition
                ServicePointManager.ServerCertificateValidationCallback = New Net.Security.RemoteCertificateValidationCallback(AddressOf SSLResult)

                Dim webClient = System.Net.WebRequest.Create(URIInfo)
                ' Anonymous instances authenticate with the process identity. The change is
                ' written to the field, so ExecuteMethod later sees WindowsAuthentication too.
                If _wsAuthenticationType = WebServiceAuthenticationType.None Then _wsAuthenticationType = WebServiceAuthenticationType.WindowsAuthentication
                webClient = GetWebServiceCredentials(webClient, _wsAuthenticationType)

                wsdlStream = webClient.GetResponse().GetResponseStream()

                ' When the response reports zero length, the WSDL is fetched again with a plain
                ' GET that sends only the user agent and no credentials.
                If webClient.GetResponse.ContentLength = 0 Then
                    Dim wsdlWebRequest As HttpWebRequest = WebRequest.Create(URIInfo)
                    wsdlWebRequest.Method = "GET"
                    wsdlWebRequest.ContentType = "text/xml"
                    If Not String.IsNullOrWhiteSpace(_userAgent) Then wsdlWebRequest.UserAgent = _userAgent

                    wsdlStream = wsdlWebRequest.GetResponse().GetResponseStream()
                End If

                LoadServiceStream(wsdlStream, URIInfo)
            End SyncLock

        Catch ex As Exception
            Events.Raise(EventTypes.Failure, $"Library.WebServices.LoadService ({URIInfo.ToString})", ex.ToString, EventCodes.WebServicesError, Nothing)
            _Exception = ex
        End Try
    End Sub

    ''' <summary>
    ''' Fills _Methods from the cache, or else by reflecting over the proxy type and storing the
    ''' list back into the cache. Expects LoadService to have stored an entry under _CurrentURI; a
    ''' missing key throws from the dictionary lookup.
    ''' </summary>
    Private Sub LoadMethods()
        SyncLock _loadLock
            Dim config As ServiceConfig = _LoadedServices(_CurrentURI)
            If Not config.MethodsList Is Nothing Then
                _Methods = config.MethodsList
                Return
            End If
            ' DeclaredOnly keeps out members inherited from the SOAP client base class, so only
            ' public instance methods written into the generated proxy are listed.
            Dim methodListing() As MethodInfo = GetServiceType.GetMethods(BindingFlags.IgnoreCase Or BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.DeclaredOnly Or BindingFlags.InvokeMethod)
            _Methods = New List(Of String)
            For x As Integer = 0 To UBound(methodListing)
                _Methods.Add(methodListing(x).Name)
            Next
            ' ServiceConfig is a structure, so the updated copy must be written back for the next
            ' instance to reuse the list.
            config.MethodsList = _Methods
            _LoadedServices(_CurrentURI) = config
        End SyncLock
    End Sub

    ''' <summary>
    ''' Accepts a server certificate only when the platform reported no policy errors for it.
    ''' </summary>
    Private Function SSLResult(sender As Object, c As System.Security.Cryptography.X509Certificates.X509Certificate, chain As System.Security.Cryptography.X509Certificates.X509Chain, sslPolicyErrors As System.Net.Security.SslPolicyErrors) As Boolean
        Return sslPolicyErrors = System.Net.Security.SslPolicyErrors.None
    End Function

    ''' <summary>
    ''' Returns each leaf parameter as a dotted name with its type. For Save(order As Order), where
    ''' Order has Id As Integer and Customer with Name As String, the result is "order.Id" → Int32
    ''' and "order.Customer.Name" → String. On failure it returns Nothing and sets Exception.
    ''' </summary>
    Public Function GetParameters(MethodName As String) As Dictionary(Of String, Type)
        _Exception = Nothing
        Try

            Dim objType As Type = GetServiceType()
            Dim paramList As New Dictionary(Of String, Type)
            ' GetMethod matches the name case-sensitively; an unknown name gives Nothing and
            ' overloads throw, and both end in the catch below.
            For Each paramInfo As ParameterInfo In objType.GetMethod(MethodName).GetParameters
                GetParameterDef(paramInfo, paramList)
            Next

            Return paramList
        Catch ex As Exception
            Events.Raise(EventTypes.Failure, $"Library.WebServices.GetParameters ({_serviceName}/{MethodName})", ex.ToString, EventCodes.WebServicesError, Nothing)
            _Exception = ex
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Adds one entry per leaf value of a parameter: plain parameters by name, object parameters by
    ''' "parameter.property". A repeated name makes Dictionary.Add throw.
    ''' </summary>
    Private Sub GetParameterDef(paramInfo As ParameterInfo, ByRef paramList As Dictionary(Of String, Type))
        If IsObjectType(paramInfo.ParameterType) Then
            ' At this first level only properties declared on the parameter's own class count, not
            ' inherited ones; deeper levels in GetPropertyDef use GetProperties, which includes
            ' inherited public ones.
            For Each tyInfo As PropertyInfo In CType(paramInfo.ParameterType, TypeInfo).DeclaredProperties
                Dim paramName As String = $"{paramInfo.Name}.{tyInfo.Name}"
                If IsObjectType(tyInfo.PropertyType) Then
                    GetPropertyDef(paramName, tyInfo, paramList, 1)
                Else
                    paramList.Add(paramName, tyInfo.PropertyType)
                End If
            Next
        Else
            ' Strings, primitives and value types such as DateTime or Guid stay as a single entry
            ' under the parameter's own name.
            paramList.Add(paramInfo.Name, paramInfo.ParameterType)
        End If
    End Sub

    ''' <summary>
    ''' Recurses into object-typed properties, extending the dotted prefix each level. The depth
    ''' counter stops at 10, so members nested deeper are silently absent from the list and the
    ''' caller's values shift to fill the gap.
    ''' </summary>
    Private Sub GetPropertyDef(paramPrefix As String, objPropertyInfo As PropertyInfo, ByRef paramList As Dictionary(Of String, Type), depthCount As Integer)
        If depthCount <= 10 Then
            For Each tyInfo As PropertyInfo In objPropertyInfo.PropertyType.GetProperties
                Dim paramName As String = ($"{paramPrefix}.{tyInfo.Name}")
                If IsObjectType(tyInfo.PropertyType) Then
                    GetPropertyDef(paramName, tyInfo, paramList, depthCount + 1)
                Else
                    paramList.Add(paramName, tyInfo.PropertyType)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' True for classes other than String, such as a generated request type or an array. False for
    ''' primitives, structures like DateTime, Decimal or Guid, and String.
    ''' </summary>
    Private Function IsObjectType(valueType As System.Type) As Boolean
        Return Not valueType.IsPrimitive AndAlso Convert.GetTypeCode(valueType) = TypeCode.Object AndAlso Not valueType.IsValueType AndAlso valueType IsNot GetType(String)
    End Function


    ''' <summary>
    ''' The setting "Lorvavex.WebService.&lt;service name&gt;" may name another type in the proxy
    ''' assembly; blank or missing falls back to the type named after the service. GetType returns
    ''' Nothing for an unknown name, and the caller fails later.
    ''' </summary>
    Public Function GetServiceType() As Type
        If String.IsNullOrWhiteSpace(Settings.GetSetting(Of String)($"Lorvavex.WebService.{_serviceName}", Nothing)) Then
            Return _proxyAssembly.GetType(_serviceName)
        Else
            Return _proxyAssembly.GetType(Settings.GetSetting(Of String)($"Lorvavex.WebService.{_serviceName}", Nothing))
        End If
    End Function

    ''' <summary>
    ''' Calls one operation and shapes the result as ReturnType asks. The proxy instance and
    ''' MethodInfo are resolved under _loadLock, and the network call runs outside it. Any failure
    ''' is logged, stored in Exception and returns String.Empty, so callers must check Exception and
    ''' not test for Nothing.
    ''' </summary>
    Public Function ExecuteMethod(MethodName As String, Parameters() As Object, Optional ReturnType As ReturnTypeDef = ReturnTypeDef.Objects) As Object
        _Exception = Nothing
        Try
            Dim serviceInstance As Object
            Dim targetMethod As MethodInfo
            SyncLock _loadLock
                Trace.Write($"WebService.Execute Start : {MethodName}")
                Dim config As ServiceConfig = _LoadedServices(_CurrentURI)

                ' A cached instance and method are used only when the cached entry already holds
                ' both and knows this method's upper-cased name; otherwise a new proxy instance is
                ' created.
                If config.Instance Is Nothing OrElse config.MethodAssemblies Is Nothing OrElse Not config.MethodAssemblies.ContainsKey(MethodName.ToUpper) Then
                    Dim serviceType As Type = GetServiceType()
                    serviceInstance = Activator.CreateInstance(serviceType)

                    ' Define the timeout
                    If Settings.GetSetting("WFFramework.WSTimeout", 0) > 0 Then
                        Dim seconds As Integer = Settings.GetSetting("WFFramework.WSTimeout", 0)
                        ' The setting's value goes unchanged into the proxy's Timeout property,
                        ' which the .NET web-services client measures in milliseconds. A setting
                        ' of 0 or less keeps the proxy's default.
                        serviceType.GetProperty("Timeout").SetValue(serviceInstance, seconds, Nothing)
                    End If

                    ' Each call on this path assigns the instance here, then lists the method
                    ' under its upper-cased name.
                    config.Instance = serviceInstance

                    Trace.Write($"WebService.Execute Created Proxy Instance : {MethodName}")
                    ' Gets the method definition
                    targetMethod = serviceType.GetMethod(MethodName)
                    Trace.Write($"WebService.Execute Identified Method : {MethodName}")
                    If config.MethodAssemblies Is Nothing Then config.MethodAssemblies = New Dictionary(Of String, MethodInfo)
                    config.MethodAssemblies.Add(MethodName.ToUpper, targetMethod)
                Else
                    serviceInstance = config.Instance
                    targetMethod = config.MethodAssemblies(MethodName.ToUpper)
                End If
            End SyncLock
            Dim inputParameters As New Dictionary(Of String, Object)
            Dim RequestResult As Object = Nothing

            ' Fix for complex objects
            Dim methodParameters As ParameterInfo() = targetMethod.GetParameters()
            ' Flattening happens when the caller passed a different number of values than the
            ' method declares, or when a parameter is not a simple type. Values are then paired by
            ' position with the dotted names from GetParameterDef.
            If methodParameters IsNot Nothing Then
                ' For Save(order As Order), with Order holding Id and Name, callers pass {5, "A"}.
                ' This yields "order.Id" → 5 and "order.Name" → "A", and SetParameterValue
                ' rebuilds a single Order argument from them.
                If Not (methodParameters.Count = Parameters.Count) OrElse HasObjectParameter(methodParameters) Then
                    Dim requestParam As New Dictionary(Of String, Type)
                    For Each paramInfo As ParameterInfo In targetMethod.GetParameters
                        GetParameterDef(paramInfo, requestParam)
                    Next

                    Dim paramCollection As New List(Of Object)
                    Dim parameterCounter As Integer = 0
                    ' Fewer values than names throw IndexOutOfRangeException, caught below; extra
                    ' values are ignored.
                    For Each paramItem In requestParam.Keys
                        inputParameters.Add(paramItem, Parameters(parameterCounter))
                        parameterCounter += 1
                    Next

                    ' For WS-Security no objects are built. The dotted names and values go to
                    ' CreateSoapEnvelopeString, and Parameters becomes an empty array that this
                    ' path does not use.
                    If _wsAuthenticationType <> WebServiceAuthenticationType.WSSE Then
                        For Each paramInfo As ParameterInfo In targetMethod.GetParameters()
                            SetParameterValue(paramInfo, inputParameters, paramCollection)
                        Next
                    End If

                    Parameters = paramCollection.ToArray
                End If
            End If

            ' Every generated proxy derives from SoapHttpClientProtocol, which carries the Url,
            ' credentials and user agent set below.
            Dim soapCall As SoapHttpClientProtocol = CType(serviceInstance, SoapHttpClientProtocol)
            If _wsAuthenticationType = WebServiceAuthenticationType.None Then _wsAuthenticationType = WebServiceAuthenticationType.WindowsAuthentication
            If Not String.IsNullOrWhiteSpace(_userAgent) Then soapCall.UserAgent = _userAgent

            ' Basic and Digest use NetworkCredential with pre-authentication and redirects
            ' allowed; Windows uses the process credentials. WSSE skips the proxy and sends a
            ' hand-built envelope; any other value invokes with the proxy's defaults.
            Select Case _wsAuthenticationType
                Case WebServiceAuthenticationType.Basic, WebServiceAuthenticationType.Digest
                    soapCall.AllowAutoRedirect = True
                    soapCall.Credentials = New System.Net.NetworkCredential(_username, _password)
                    soapCall.Credentials.GetCredential(New Uri(soapCall.Url), "Basic")
                    soapCall.PreAuthenticate = True

                    RequestResult = targetMethod.Invoke(soapCall, Parameters)
                Case WebServiceAuthenticationType.WindowsAuthentication
                    soapCall.Credentials = System.Net.CredentialCache.DefaultNetworkCredentials()
                    soapCall.PreAuthenticate = True

                    RequestResult = targetMethod.Invoke(soapCall, Parameters)
                Case WebServiceAuthenticationType.WSSE
                    Dim ns As String = ""
                    ' The service namespace comes from a named "Namespace" argument on the proxy
                    ' class's attributes, such as the binding attribute the importer generates. If
                    ' several carry it, the last one read wins.
                    For Each cad As CustomAttributeData In targetMethod.ReflectedType.CustomAttributes
                        For Each cau As CustomAttributeNamedArgument In cad.NamedArguments
                            If cau.MemberName = "Namespace" Then
                                ns = CStr(cau.TypedValue.Value)
                            End If
                        Next
                    Next

                    ' Without flattening inputParameters is empty, so the envelope carries only
                    ' the security header and no body.
                    Dim xml As String = CreateSoapEnvelopeString(_username, _password, ns, inputParameters)
                    Dim strResult As String = CallWebService(soapCall.Url, _username, _password, xml).InnerXml

                    Dim doc As New XmlDocument()
                    doc.XmlResolver = Nothing
                    doc.LoadXml(strResult)
                    ' The last child of the envelope is taken to be the SOAP Body; its first child
                    ' is normally the operation's response element.
                    Dim xmn As XmlNode = doc.DocumentElement.LastChild
                    Dim results As List(Of Dictionary(Of String, Object)) = New List(Of Dictionary(Of String, Object))
                    ' With the default, ProcessXmlRecursive searches downward for the first level
                    ' that looks like a list of rows or a single row.
                    If String.IsNullOrWhiteSpace(NivelXml) Then NivelXml = "0"
                    ' Only the first character is tested. "2" walks Body → first child → its first
                    ' child and turns that node's children into rows. "12" walks twelve levels,
                    ' and a value like "1x" makes CInt throw.
                    If Char.IsNumber(NivelXml) Then
                        If CInt(NivelXml) = 0 Then
                            results = Me.ProcessXmlRecursive(xmn.ChildNodes(0))
                        Else

                            Dim level As XmlNode = xmn
                            For i = 1 To CInt(NivelXml)
                                level = level.ChildNodes(0)
                            Next

                            results = Me.ProcessXml(level)
                        End If
                    Else
                        ' A name like "ns:Order" becomes "Order", and ProcessXml then collects
                        ' every Order element in the service namespace, at any depth.
                        If NivelXml.Contains(":") Then
                            NivelXml = NivelXml.Split(":")(1)
                        End If
                        _nodeName = NivelXml
                        results = Me.ProcessXml(ns, strResult)
                    End If
                    ' Several rows come back as the whole list, one row as its dictionary, and no
                    ' rows as Nothing.
                    RequestResult = IIf(results.Count > 1, results, results.FirstOrDefault)
                Case Else
                    RequestResult = targetMethod.Invoke(soapCall, Parameters)
            End Select

            Trace.Write($"WebService.Execute Executed WebService : ReturnType = {ReturnType.ToString}")
            ' DataSet, Text and eString share Objects' value, so they return the raw result; the
            ' Else branch is reached only by undefined numeric values.
            Select Case ReturnType
                Case ReturnTypeDef.Objects
                    Return RequestResult
                Case ReturnTypeDef.XML
                    Return Objects.ConvertObjectToXML(RequestResult, MethodName)
                Case ReturnTypeDef.Serialized
                    Dim serializedString As String
                    Try
                        serializedString = Objects.ConvertObjectToString(RequestResult)
                    Catch ex As Exception
                        serializedString = String.Empty
                    End Try
                    ' Serialized falls back to the XML form when string conversion throws or
                    ' yields blank text.
                    If String.IsNullOrWhiteSpace(serializedString) Then serializedString = Objects.ConvertObjectToXML(RequestResult, MethodName)
                    Return serializedString
                Case Else
                    Return String.Empty
            End Select

        Catch ex As Exception
            Events.Raise(EventTypes.Failure, $"Library.WebServices.GetParameters ({_serviceName}/{MethodName})", ex.ToString, EventCodes.WebServicesError, Nothing)
            _Exception = ex
            ' The failure value is an empty string, not Nothing, for every ReturnType.
            Return String.Empty
        Finally
            Trace.Write($"WebService.Execute End : {MethodName}")
        End Try
    End Function

    ''' <summary>
    ''' True when any parameter type is neither primitive nor one of SimpleTypes. A Nullable or enum
    ''' parameter counts as an object here even though IsObjectType later treats it as a single
    ''' value.
    ''' </summary>
    Public Function HasObjectParameter(ByVal parameters() As ParameterInfo) As Boolean
        If parameters Is Nothing Then Return False
        Return parameters.Where(Function(p) IsSimpleType(p.ParameterType) = False).Select(Function(p) p).Any()
    End Function
    Public Function IsSimpleType(ByVal type As Type) As Boolean
        Return type.IsPrimitive Or WebServices.SimpleTypes.Contains(type)
    End Function
    ''' <summary>
    ''' Rebuilds one argument for the proxy from the dotted-name values. Object parameters get a new
    ''' instance from Objects.GetObjectFromType with each leaf converted by Convert.ChangeType;
    ''' other parameters take their value by plain name. A missing name throws KeyNotFoundException.
    ''' </summary>
    Private Sub SetParameterValue(paramInfo As ParameterInfo, paramList As Dictionary(Of String, Object), ByRef paramCollection As List(Of Object))
        If IsObjectType(paramInfo.ParameterType) Then
            Dim paramObject As Object = Objects.GetObjectFromType(paramInfo.ParameterType)
            For Each tyInfo As PropertyInfo In CType(paramInfo.ParameterType, TypeInfo).DeclaredProperties
                Dim paramName As String = $"{paramInfo.Name}.{tyInfo.Name}"
                If IsObjectType(tyInfo.PropertyType) Then
                    SetPropertyValues(paramName, tyInfo, paramList, paramObject, 1)
                Else
                    ' ChangeType turns "5" into 5 for an Int32 property; a Nothing value for a
                    ' value-type property throws InvalidCastException.
                    Dim valueProperty As Object = Convert.ChangeType(paramList(paramName), tyInfo.PropertyType)
                    paramObject.GetType.GetProperty(tyInfo.Name).SetValue(paramObject, valueProperty)
                End If
            Next
            paramCollection.Add(paramObject)
        Else
            paramCollection.Add(paramList(paramInfo.Name))
        End If
    End Sub

    ''' <summary>
    ''' Builds the nested object for one property, fills its leaves and nested objects the same way,
    ''' then assigns it to the parent. Beyond depth 10 nothing is assigned, so that property keeps
    ''' whatever the parent's new instance held.
    ''' </summary>
    Private Sub SetPropertyValues(paramPrefix As String, objPropertyInfo As PropertyInfo, paramList As Dictionary(Of String, Object), ByRef newObject As Object, depthCount As Integer)
        If depthCount <= 10 Then
            Dim propertyObject As Object = Objects.GetObjectFromType(objPropertyInfo.PropertyType)
            For Each tyInfo As PropertyInfo In objPropertyInfo.PropertyType.GetProperties
                Dim paramName As String = $"{paramPrefix}.{tyInfo.Name}"
                If IsObjectType(tyInfo.PropertyType) Then
                    SetPropertyValues(paramName, tyInfo, paramList, propertyObject, depthCount + 1)
                Else
                    Dim valueProperty As Object = Convert.ChangeType(paramList(paramName), tyInfo.PropertyType)
                    propertyObject.GetType.GetProperty(tyInfo.Name).SetValue(propertyObject, valueProperty)
                End If
            Next
            newObject.GetType.GetProperty(objPropertyInfo.Name).SetValue(newObject, propertyObject)
        End If
    End Sub

    ''' <summary>
    ''' Calls the operation for real and describes the shape of its result as RETURNINFO XML. TYPE
    ''' is NORETURN, LIST, OBJECT or VALUE, and a DEFINITION lists the fields where there are any.
    ''' Unlike ExecuteMethod it creates a new proxy each time, sets no timeout and converts no
    ''' complex parameters for the SOAP proxy path.
    ''' </summary>
    Public Function GetMethodResultDefinition(MethodName As String, Parameters() As Object, Optional authenticationtype As WebServiceAuthenticationType = Nothing) As String
        _Exception = Nothing
        Try
            Dim serviceType As Type = GetServiceType()
            Dim serviceInstance As Object = Activator.CreateInstance(serviceType)
            Dim targetMethod As MethodInfo = serviceType.GetMethod(MethodName)
            Dim soapCall As SoapHttpClientProtocol = Nothing
            Dim RequestResult As Object = Nothing

            soapCall = CType(serviceInstance, SoapHttpClientProtocol)
            If Not String.IsNullOrWhiteSpace(_userAgent) Then soapCall.UserAgent = _userAgent

            ' None is not upgraded here, but the Else branch gives it the process credentials, so
            ' it behaves like WindowsAuthentication.
            Select Case _wsAuthenticationType
                Case WebServiceAuthenticationType.Basic, WebServiceAuthenticationType.Digest
                    soapCall.Credentials = New System.Net.NetworkCredential(_username, _password)
                    soapCall.Credentials.GetCredential(New Uri(soapCall.Url), "Basic")
                    soapCall.PreAuthenticate = True

                    RequestResult = targetMethod.Invoke(soapCall, Parameters)
                Case WebServiceAuthenticationType.WindowsAuthentication
                    soapCall.Credentials = System.Net.CredentialCache.DefaultNetworkCredentials()
                    soapCall.PreAuthenticate = True

                    RequestResult = targetMethod.Invoke(soapCall, Parameters)
                Case WebServiceAuthenticationType.WSSE

                    Dim inputParameters As New Dictionary(Of String, Object)

                    ' Fix for complex objects
                    Dim methodParameters As ParameterInfo() = targetMethod.GetParameters()
                    If methodParameters IsNot Nothing Then
                        ' Only the dotted names and values are collected, for the envelope;
                        ' without flattening they stay empty and the body is left out.
                        If Not (methodParameters.Count = Parameters.Count) OrElse HasObjectParameter(methodParameters) Then
                            Dim requestParam As New Dictionary(Of String, Type)
                            For Each paramInfo As ParameterInfo In targetMethod.GetParameters
                                GetParameterDef(paramInfo, requestParam)
                            Next

                            Dim paramCollection As New List(Of Object)
                            Dim parameterCounter As Integer = 0
                            For Each paramItem In requestParam.Keys
                                inputParameters.Add(paramItem, Parameters(parameterCounter))
                                parameterCounter += 1
                            Next
                        End If
                    End If

                    Dim ns As String = ""

                    For Each cad As CustomAttributeData In targetMethod.ReflectedType.CustomAttributes
                        For Each cau As CustomAttributeNamedArgument In cad.NamedArguments
                            If cau.MemberName = "Namespace" Then
                                ns = CStr(cau.TypedValue.Value)
                            End If
                        Next
                    Next

                    Dim xml As String = CreateSoapEnvelopeString(_username, _password, ns, inputParameters)
                    Dim strResult As String = CallWebService(soapCall.Url, _username, _password, xml).InnerXml

                    Dim doc As New XmlDocument()
                    doc.XmlResolver = Nothing
                    doc.LoadXml(strResult)
                    Dim xmn As XmlNode = doc.DocumentElement.LastChild
                    Dim results As List(Of Dictionary(Of String, Object)) = New List(Of Dictionary(Of String, Object))
                    If String.IsNullOrWhiteSpace(NivelXml) Then NivelXml = "0"
                    If Char.IsNumber(NivelXml) Then
                        If CInt(NivelXml) = 0 Then
                            results = Me.ProcessXmlRecursive(xmn.ChildNodes(0))
                        Else

                            Dim level As XmlNode = xmn
                            For i = 1 To CInt(NivelXml)
                                level = level.ChildNodes(0)
                            Next

                            results = Me.ProcessXml(level)
                        End If
                    Else
                        If NivelXml.Contains(":") Then
                            NivelXml = NivelXml.Split(":")(1)
                        End If
                        _nodeName = NivelXml
                        results = Me.ProcessXml(ns, strResult)
                    End If
                    ' Unlike ExecuteMethod, a single row is also checked for content: an empty
                    ' dictionary or an empty list gives NORETURN.
                    If results.Count > 1 Then
                        RequestResult = results
                    ElseIf results IsNot Nothing AndAlso results.Any Then
                        Dim d = results.FirstOrDefault
                        If d IsNot Nothing AndAlso d.Keys.Any Then
                            ' For endpoints whose URL contains that text, a single row holding
                            ' "code" and "desc" keys is treated as no result.
                            If soapCall.Url.Contains("norlalor") AndAlso d.Keys.Contains("code") AndAlso d.Keys.Contains("desc") Then
                                RequestResult = Nothing
                            Else
                                RequestResult = d
                            End If
                        Else
                            RequestResult = Nothing
                        End If
                    Else
                        RequestResult = Nothing
                    End If

                Case Else
                    soapCall.Credentials = System.Net.CredentialCache.DefaultNetworkCredentials()
                    soapCall.PreAuthenticate = True

                    RequestResult = targetMethod.Invoke(soapCall, Parameters)
            End Select

            Dim resultDef As New StringBuilder
            resultDef.AppendLine("<RETURNINFO>")
            ' The checks run in order: typed row lists and single rows first, then arrays and
            ' other objects through Objects.GetObjectXMLDefinition, and finally scalar values by
            ' their type name.
            If RequestResult Is Nothing Then
                resultDef.AppendLine("<TYPE>NORETURN</TYPE>")
            ElseIf TypeOf (RequestResult) Is List(Of Dictionary(Of String, Object)) Then
                resultDef.AppendLine("<TYPE>LIST</TYPE>")
                resultDef.AppendLine("<DEFINITION>")
                resultDef.AppendLine($"<{_nodeName}>")
                Dim listOfDictionary As List(Of Dictionary(Of String, Object)) = RequestResult
                For Each item As KeyValuePair(Of String, Object) In listOfDictionary.FirstOrDefault
                    ' Row values parsed from XML are strings, so a row {Id: "5"} is written as
                    ' <Id><![CDATA[String]]></Id>.
                    resultDef.AppendLine($"<{item.Key}><![CDATA[{Convert.GetTypeCode(item.Value)}]]></{item.Key}>")
                Next
                resultDef.AppendLine($"</{_nodeName}>")
                resultDef.AppendLine("</DEFINITION>")

            ElseIf TypeOf (RequestResult) Is Dictionary(Of String, Object) Then
                resultDef.AppendLine("<TYPE>OBJECT</TYPE>")
                resultDef.AppendLine("<DEFINITION>")
                For Each item In RequestResult
                    resultDef.AppendLine($"<{item.Key}><![CDATA[{Convert.GetTypeCode(item.Value)}]]></{item.Key}>")
                Next
                resultDef.AppendLine("</DEFINITION>")
            ElseIf Objects.IsArray(RequestResult.GetType) Then
                resultDef.AppendLine("<TYPE>LIST</TYPE>")
                resultDef.AppendLine("<DEFINITION>")
                resultDef.Append(Objects.GetObjectXMLDefinition(RequestResult))
                resultDef.AppendLine("</DEFINITION>")

            ElseIf IsObjectType(RequestResult.GetType) Then
                resultDef.AppendLine("<TYPE>OBJECT</TYPE>")
                resultDef.AppendLine("<DEFINITION>")
                resultDef.Append(Objects.GetObjectXMLDefinition(RequestResult))
                resultDef.AppendLine("</DEFINITION>")
            Else
                resultDef.AppendLine("<TYPE>VALUE</TYPE>")
                resultDef.AppendFormat("<VALUETYPE>{0}</VALUETYPE>", RequestResult.GetType.Name)
                resultDef.AppendLine()
            End If

            resultDef.AppendLine("</RETURNINFO>")
            Return resultDef.ToString

        Catch ex As Exception
            Events.Raise(EventTypes.Failure, $"Library.WebServices.GetParameters ({_serviceName}/{MethodName})", ex.ToString, EventCodes.WebServicesError, Nothing)
            _Exception = ex
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Gives a result already obtained, for example from ExecuteMethod, the same RETURNINFO
    ''' description without calling the service. An empty row list has no first row to describe, so
    ''' the loop fails and the catch returns String.Empty.
    ''' </summary>
    Public Function GetResultDefinition(wsResult As Object) As String
        Try
            Dim resultDef As New StringBuilder
            resultDef.AppendLine("<RETURNINFO>")
            If wsResult Is Nothing Then
                resultDef.AppendLine("<TYPE>NORETURN</TYPE>")
            ElseIf TypeOf (wsResult) Is List(Of Dictionary(Of String, Object)) Then
                resultDef.AppendLine("<TYPE>LIST</TYPE>")
                resultDef.AppendLine("<DEFINITION>")
                resultDef.AppendLine($"<{_nodeName}>")
                Dim listOfDictionary As List(Of Dictionary(Of String, Object)) = wsResult
                For Each item As KeyValuePair(Of String, Object) In listOfDictionary.FirstOrDefault
                    resultDef.AppendLine($"<{item.Key}><![CDATA[{Convert.GetTypeCode(item.Value)}]]></{item.Key}>")
                Next
                resultDef.AppendLine($"</{_nodeName}>")
                resultDef.AppendLine("</DEFINITION>")

            ElseIf TypeOf (wsResult) Is Dictionary(Of String, Object) Then
                resultDef.AppendLine("<TYPE>OBJECT</TYPE>")
                resultDef.AppendLine("<DEFINITION>")
                For Each item In wsResult
                    resultDef.AppendLine($"<{item.Key}><![CDATA[{Convert.GetTypeCode(item.Value)}]]></{item.Key}>")
                Next
                resultDef.AppendLine("</DEFINITION>")
            ElseIf Objects.IsArray(wsResult.GetType) Then
                resultDef.AppendLine("<TYPE>LIST</TYPE>")
                resultDef.AppendLine("<DEFINITION>")
                resultDef.Append(Objects.GetObjectXMLDefinition(wsResult))
                resultDef.AppendLine("</DEFINITION>")

            ElseIf IsObjectType(wsResult.GetType) Then
                resultDef.AppendLine("<TYPE>OBJECT</TYPE>")
                resultDef.AppendLine("<DEFINITION>")
                resultDef.Append(Objects.GetObjectXMLDefinition(wsResult))
                resultDef.AppendLine("</DEFINITION>")
            Else
                resultDef.AppendLine("<TYPE>VALUE</TYPE>")
                resultDef.AppendFormat("<VALUETYPE>{0}</VALUETYPE>", wsResult.GetType.Name)
                resultDef.AppendLine()
            End If

            resultDef.AppendLine("</RETURNINFO>")
            Return resultDef.ToString

        Catch ex As Exception
            Events.Raise(EventTypes.Failure, $"Library.WebServices.GetResultDefinition({wsResult.GetType.FullName})", ex.ToString, EventCodes.WebServicesError, Nothing)
            _Exception = ex
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Wraps the parameters in a SOAP 1.1 envelope whose header carries a WS-Security UsernameToken
    ''' with the password as plain text. With an empty parameter dictionary only the header is sent.
    ''' </summary>
    Public Function CreateSoapEnvelopeString(username As String, password As String, ns As String, parameters As Dictionary(Of String, Object)) As String
        Dim prefix As String = ""
        If Not String.IsNullOrWhiteSpace(ns) Then
            ' A service namespace such as "urn:orders" becomes the "ns" prefix declared on the
            ' envelope, and every body element is written as "ns:Name". Without a namespace the
            ' elements have no prefix.
            ns = $"xmlns:ns=""{ns}"""
            prefix = "ns:"
        End If

        Dim xml As New System.Text.StringBuilder
        xml.AppendLine(String.Concat("<soapenv:Envelope xmlns:soapenv=""http://schemas.xmlsoap.org/soap/envelope/"" ", ns, ">"))
        ' The mustUnderstand flag tells the service it must process the security header or reject
        ' the message.
        xml.AppendLine("<soapenv:Header d1p1:mustUnderstand=""1"" xmlns:d1p1=""http://www.w3.org/2003/05/soap-envelope"" xmlns=""http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-secext-1.0.xsd"">")
        xml.AppendLine("<wsse:Security xmlns:wsse=""http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-secext-1.0.xsd"">")
        xml.AppendLine("<wsse:UsernameToken>")
        xml.AppendLine("<wsse:Username>" & username & "</wsse:Username>")
        xml.AppendLine("<wsse:Password Type=""http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-username-token-profile-1.0#PasswordText"">" & password & "</wsse:Password>")
        xml.AppendLine("</wsse:UsernameToken>")
        xml.AppendLine("</wsse:Security>")
        xml.AppendLine("</soapenv:Header>")
        If parameters.Any Then
            xml.Append(CreateSoapBodyString(prefix, parameters))
        End If
        xml.AppendLine("</soapenv:Envelope>")
        Return xml.ToString
    End Function

    ''' <summary>
    ''' Turns dotted names into nested elements under the first name's root. "req.Id" = 5 and
    ''' "req.Name" = "A" give
    ''' &lt;req&gt;&lt;Id&gt;5&lt;/Id&gt;&lt;Name&gt;A&lt;/Name&gt;&lt;/req&gt;, each with the
    ''' prefix. Only the last segment of a name carries a value; parent elements stay empty.
    ''' </summary>
    Public Function CreateSoapBodyString(prefix As String, parameters As Dictionary(Of String, Object)) As String
        ' Creates the list of items derived from the parameters
        Dim itens As New List(Of ItemXml)
        Dim lastParentValue As String = ""

        ' Builds a flat ItemXml list holding each segment's parent; lastParentValue tracks the
        ' previous segment of the current name and is reset before the next name.
        For Each item In parameters
            Dim indexItem As Integer = 0
            Dim ar() As String = item.Key.Split(".")
            For Each col As String In ar
                Dim valor As String = ""
                If indexItem = ar.Length - 1 Then valor = item.Value Else valor = ""
                ' A first segment becomes a root item only while no item lists it as parent yet,
                ' so "req.Id" followed by "req.Name" adds "req" once.
                If String.IsNullOrEmpty(lastParentValue) AndAlso itens.Any(Function(z) z.Pai = col) = False Then
                    itens.Add(New ItemXml With {.Pai = String.Empty, .Nome = col, .Valor = String.Empty})
                ElseIf itens.Any(Function(z) z.Pai = lastParentValue AndAlso z.Nome = col) = False AndAlso Not String.IsNullOrEmpty(lastParentValue) Then
                    itens.Add(New ItemXml With {.Pai = lastParentValue, .Nome = col, .Valor = valor})
                End If
                indexItem += 1
                lastParentValue = col
            Next
            lastParentValue = ""
        Next

        lastParentValue = ""
        Dim xml As New System.Text.StringBuilder
        ' The first item, the root of the first name, wraps the whole body; an empty list would
        ' throw here, which is why the envelope skips the body when there are no parameters.
        Dim mainNode As ItemXml = itens.ElementAt(0)
        xml.AppendLine("<soapenv:Body>")
        xml.AppendLine(String.Format("<{0}{1}>", prefix, mainNode.Nome))
        ' Items whose parent was just written out with its children are skipped. For
        ' "req.filter.From" = 1, filter writes <filter><From>1</From></filter>, and the following
        ' From item, whose parent equals the last name written, is not emitted again.
        For Each item As ItemXml In itens.Skip(1).Where(Function(x) x.Pai <> lastParentValue AndAlso x.Valor IsNot Nothing)
            xml.Append(String.Format("<{0}{1}>{2}", prefix, item.Nome, item.Valor))
            For Each subItem As ItemXml In itens.Where(Function(x) x.Pai = item.Nome)
                ' Children of a child are written one level further; levels below that have no
                ' loop of their own.
                If itens.Any(Function(x) x.Pai = subItem.Nome) Then
                    xml.AppendLine(String.Format("<{0}{1}>", prefix, subItem.Nome))
                    For Each subItem2 As ItemXml In itens.Where(Function(x) x.Pai = subItem.Nome)
                        xml.AppendLine(String.Format("<{0}{1}>{2}</{3}{4}>", prefix, subItem2.Nome, subItem2.Valor, prefix, subItem2.Nome))
                    Next
                    xml.AppendLine(String.Format("</{0}{1}>", prefix, subItem.Nome))
                    lastParentValue = item.Nome
                Else
                    xml.AppendLine(String.Format("<{0}{1}>{2}</{3}{4}>", prefix, subItem.Nome, subItem.Valor, prefix, subItem.Nome))
                End If
            Next
            xml.AppendLine(String.Format("</{0}{1}>", prefix, item.Nome))
            lastParentValue = item.Nome
        Next
        xml.AppendLine(String.Format("</{0}{1}>", prefix, mainNode.Nome))
        xml.AppendLine("</soapenv:Body>")

        Return xml.ToString
    End Function

    ''' <summary>
    ''' Posts the envelope as UTF-8 text/xml to the endpoint and parses the reply into an
    ''' XmlDocument. An HTTP error status, such as a SOAP fault returned with status 500, makes
    ''' GetResponse throw a WebException, and the catch passes it on unchanged.
    ''' </summary>
    Public Function CallWebService(urlAddress As String, username As String, password As String, xml As String) As XmlDocument
        Dim strResult As String = ""
        Dim httpRequest As HttpWebRequest = DirectCast(WebRequest.Create(New Uri(urlAddress)), HttpWebRequest)
        httpRequest.Method = "POST"
        httpRequest.ContentType = "text/xml"
        httpRequest.UserAgent = _userAgent

        Dim builder As New StringBuilder
        builder.Append(xml)

        ' ContentLength must be the UTF-8 byte count and must be set before the request stream is
        ' opened.
        Dim buffer() As Byte = UTF8Encoding.UTF8.GetBytes(builder.ToString)
        httpRequest.ContentLength = buffer.Length
        Using dataStream As Stream = httpRequest.GetRequestStream
            dataStream.Write(buffer, 0, buffer.Length)
        End Using

        Dim rtDoc As New XmlDocument()
        Try
            Using response As HttpWebResponse = DirectCast(httpRequest.GetResponse, HttpWebResponse)
                Using reader As New StreamReader(response.GetResponseStream)
                    strResult = reader.ReadToEnd
                    reader.Close()
                End Using
            End Using

            ' Without a resolver the parser does not load external resources the response refers
            ' to.
            rtDoc.XmlResolver = Nothing
            rtDoc.LoadXml(strResult)

            Return rtDoc
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Collects every element in namespace ns whose local name is NivelXml and makes one dictionary
    ''' per element from all its descendants at any depth. Keys are local names in ns (others keep
    ''' their "{uri}name" form) and values the text. A repeated name inside one element throws, and
    ''' the empty catch then returns the rows gathered so far.
    ''' </summary>
    Public Function ProcessXml(ns As String, xml As String) As List(Of Dictionary(Of String, Object))
        Dim resultado As List(Of Dictionary(Of String, Object)) = New List(Of Dictionary(Of String, Object))
        Try
            Dim z As XNamespace = ns
            ' XNamespace plus a string forms the expanded name, so the name matches only in that
            ' namespace; an empty ns matches elements with no namespace.
            Dim x1 As IEnumerable(Of XElement) = XDocument.Parse(xml).Descendants(z + NivelXml)
            For Each node As XElement In x1
                Dim item As New Dictionary(Of String, Object)
                For Each n2 In node.Descendants
                    Dim nome As String
                    If n2.Name.ToString.StartsWith("{") Then
                        nome = n2.Name.ToString().Replace("{" + ns + "}", "")
                    Else
                        nome = n2.Name.ToString
                    End If
                    ' A descendant that has children of its own also becomes a key, with the
                    ' joined text of everything under it.
                    item.Add(nome, n2.Value)
                Next
                resultado.Add(item)
            Next
        Catch ex As Exception
        End Try
        Return resultado
    End Function

    ''' <summary>
    ''' Treats each child of the node as one row and maps that child's children to their inner text
    ''' by local name. The first child's name becomes _nodeName. A node with no children throws on
    ''' the first child, and the empty catch returns an empty list.
    ''' </summary>
    Public Function ProcessXml(node As Xml.XmlNode) As List(Of Dictionary(Of String, Object))

        Dim results As List(Of Dictionary(Of String, Object)) = New List(Of Dictionary(Of String, Object))
        Try
            If Not node Is Nothing Then

                Dim nodes As XmlNodeList = node.ChildNodes
                _nodeName = nodes(0).LocalName
                For Each n As XmlNode In nodes
                    Dim item As Dictionary(Of String, Object) = New Dictionary(Of String, Object)
                    For z = 0 To n.ChildNodes.Count - 1
                        item.Add(n.ChildNodes(z).LocalName, n.ChildNodes(z).InnerText)
                    Next
                    results.Add(item)
                Next
            End If
        Catch ex As Exception
        End Try

        Return results
    End Function

    ''' <summary>
    ''' Walks down first children until one level looks like rows, then returns them. Given Body →
    ''' GetOrdersResponse → GetOrdersResult → Order, Order, each Order holding Id and Name, it skips
    ''' the single-child response, reaches the result, and returns two rows with _nodeName "Order".
    ''' A branch that reaches a leaf without matching returns an empty list.
    ''' </summary>
    Public Function ProcessXmlRecursive(node As XmlNode) As List(Of Dictionary(Of String, Object))
        Dim results As List(Of Dictionary(Of String, Object)) = New List(Of Dictionary(Of String, Object))
        Try
            If Not node Is Nothing Then
                ' Several children whose first child itself has several children are read as a
                ' list of rows; several children with a simple first child send the walk into that
                ' first child instead.
                If node.ChildNodes.Count > 1 Then
                    If node.ChildNodes(0).ChildNodes.Count > 1 Then

                        Dim nodes As XmlNodeList = node.ChildNodes
                        _nodeName = nodes(0).LocalName
                        For Each n As XmlNode In nodes
                            Dim item As Dictionary(Of String, Object) = New Dictionary(Of String, Object)
                            For z = 0 To n.ChildNodes.Count - 1
                                item.Add(n.ChildNodes(z).LocalName, n.ChildNodes(z).InnerText)
                            Next
                            results.Add(item)
                        Next
                    Else
                        ' Any exception along the walk, such as a repeated key, is swallowed by
                        ' the catch below, and an empty list comes back.
                        Return Me.ProcessXmlRecursive(node.ChildNodes(0))
                    End If

                ElseIf node.ParentNode.Name <> "SOAP-ENV:Body" AndAlso node.ChildNodes.Count = 1 AndAlso node.ChildNodes(0).ChildNodes.Count > 1 Then
                    ' A single child holding several children becomes one row. This case is
                    ' skipped directly under an element named exactly "SOAP-ENV:Body", so the
                    ' response wrapper itself is never read as a row.
                    Dim nodes As XmlNodeList = node.ChildNodes(0).ChildNodes

                    Dim item As Dictionary(Of String, Object) = New Dictionary(Of String, Object)
                    For z = 0 To nodes.Count - 1
                        item.Add(nodes(z).LocalName, nodes(z).InnerText)
                    Next
                    results.Add(item)
                Else
                    ' At a node with no children this passes Nothing, which ends the walk with an
                    ' empty list.
                    Return Me.ProcessXmlRecursive(node.ChildNodes(0))
                End If
            End If
        Catch ex As Exception
        End Try
        Return results
    End Function

    ''' <summary>
    ''' One segment of a dotted parameter name in CreateSoapBodyString: Nome is the segment, Pai the
    ''' segment before it (empty for a root), and Valor the value for the last segment or an empty
    ''' string for the others.
    ''' </summary>
    Public Class ItemXml
        Public Property Pai As String
        Public Property Nome As String
        Public Property Valor As Object
    End Class

    ''' <summary>
    ''' Base class for ASMX services that also acts as its own HTTP handler factory, so a derived
    ''' service class can be registered directly as the handler for its path.
    ''' </summary>
    Public MustInherit Class WFWebServiceBase
        Inherits System.Web.Services.WebService
        Implements System.Web.IHttpHandlerFactory

        ''' <summary>
        ''' One framework factory and one reflected method, shared by all derived services and
        ''' looked up once per AppDomain.
        ''' </summary>
        Private Shared wshf As WebServiceHandlerFactory = New WebServiceHandlerFactory()
        ''' <summary>
        ''' CoreGetHandler is a non-public member of the framework factory, so it is found by name
        ''' with NonPublic binding; if the name is absent the field is Nothing and GetHandler
        ''' throws.
        ''' </summary>
        Private Shared coreGetHandlerMethod As MethodInfo = GetType(WebServiceHandlerFactory).GetMethod("CoreGetHandler", BindingFlags.Instance Or BindingFlags.NonPublic)

        Public Function GetHandler(context As System.Web.HttpContext, requestType As String, url As String, pathTranslated As String) As System.Web.IHttpHandler Implements System.Web.IHttpHandlerFactory.GetHandler
            ' Passes the concrete derived type, so the framework builds the handler for the
            ' service class actually registered and not for this base class.
            Return DirectCast(coreGetHandlerMethod.Invoke(wshf, New Object() {Me.GetType(), context, context.Request, context.Response}), System.Web.IHttpHandler)
        End Function

        Public Sub ReleaseHandler(handler As System.Web.IHttpHandler) Implements System.Web.IHttpHandlerFactory.ReleaseHandler
            ' No implementation necessary.
        End Sub
    End Class

End Class
