' Builds a client for a SOAP web service at run time: it gets the WSDL from inline configuration
' or by HTTP, generates a Visual Basic proxy class from it, compiles that class in memory, and
' then calls one configured method through reflection. Compiled proxies are cached per upper-cased
' WSDL URL in a shared dictionary guarded by one shared lock, so later instances pointing at the
' same URL skip the download and compilation. The constructor runs Initialize, then LoadService,
' then CreateServiceProxy, then LoadServiceStream; ExecuteService then resolves the method, builds
' arguments with GetExecParameters, applies credentials and invokes the proxy. For WSSE it instead
' posts a hand-built envelope and flattens the XML reply into dictionaries. Results come back as a
' ServiceReturn holding a status code, the content and a map of return property names to types,
' while loading errors are raised as events and kept in Exception.
Imports DrataVia.Library.ContextManagement
Imports DrataVia.Monitoring
Imports DrataVia.Library.Common

Imports System.Reflection
Imports System.Web
Imports System.Web.Services.Description
Imports System.Web.Services.Protocols
Imports System.Net
Imports System.CodeDom.Compiler
Imports System.Web.Services
Imports System.Xml
Imports System.Xml.Schema
Imports System.Xml.Serialization
Imports System.IO
Imports System.Text
Imports Microsoft.VisualBasic
Imports System.Data.SqlClient
Imports System.Threading
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security
Imports System.Xml.Linq
Imports System.Text.RegularExpressions
Imports System.CodeDom
Imports System.Net.Http


Namespace Services
''' <summary>
''' The ws library defines classes and function to access and consume web services
''' </summary>
Public Class SOAPServices
#Region "Fields"
    ''' <summary>
    ''' Caller settings for this instance (URL, method name, credentials, parameters, mock and
    ''' return options); nearly every method reads it and ExecuteWSSEService may rewrite XMLLevel.
    ''' </summary>
    Private _Configuration As SOAPConfiguration
    ''' <summary>
    ''' Shared cache of compiled proxies keyed by trimmed upper-case WSDL URL; SaveCurrentConfig
    ''' creates it lazily, and every read or write happens under _LoadLock.
    ''' </summary>
    Private Shared _LoadedServices As Dictionary(Of String, ServiceConfig)
    ''' <summary>
    ''' Holds the last captured error; ListParameters, ExecuteService and CreateServiceProxy clear
    ''' it first, so callers should check it right after each call.
    ''' </summary>
    Private _Exception As Exception
    ''' <summary>
    ''' ServiceConfig is a Structure, so this is a copy of the cached entry: replacing one of its
    ''' fields reaches the cache only when SaveCurrentConfig writes the copy back.
    ''' </summary>
    Private _CurrentConfig As ServiceConfig
    ''' <summary>
    ''' Element name used while flattening WSSE replies; it is set from XMLLevel or from the local
    ''' name of the first child node being flattened.
    ''' </summary>
    Private _nodeName As String
    ''' <summary>
    ''' One lock shared by all instances, used both for loading proxies and for resolving method
    ''' instances.
    ''' </summary>
    Private Shared _LoadLock As New Object
#End Region

#Region "Properties"
    ''' <summary>
    ''' Name of the first service element in the WSDL; it is Nothing when loading failed and
    ''' _CurrentConfig is still a default structure.
    ''' </summary>
    Public ReadOnly Property ServiceName As String
        Get
            Return _CurrentConfig.ServiceName
        End Get
    End Property
    ''' <summary>
    ''' Filled by LoadMethods with the public instance methods declared on the generated proxy
    ''' class.
    ''' </summary>
    Public ReadOnly Property Methods As List(Of String)
        Get
            Return _CurrentConfig.MethodsList
        End Get
    End Property
    Public ReadOnly Property Exception As Exception
        Get
            Return _Exception
        End Get
    End Property
#End Region

#Region "Public Methods"
    ''' <summary>
    ''' Validates the URL, then loads or reuses the compiled proxy; most loading failures are raised
    ''' as events and left in Exception rather than thrown, so check Exception after construction.
    ''' </summary>
    Public Sub New(config As SOAPConfiguration)
        If config Is Nothing OrElse String.IsNullOrWhiteSpace(config.Url) Then
            Throw New Exception("The SOAP Service is not configured!")
        End If

        _Configuration = config

        ' Must run before anything reads _CurrentConfig, because ServiceName, Methods and
        ' ExecuteService all depend on the proxy it loads.
        Initialize()
        WriteTraceInfo($"SOAPServices", $"Initialized URL:{config.Url}")
    End Sub
    ''' <summary>
    ''' Flattens the named method's parameters into a path-to-type map: simple parameters map by
    ''' name, and object parameters expand into dotted property paths, recursing through nested
    ''' objects. Example: parameter req with Id As Integer and Addr whose type has City As String
    ''' gives "req.Id"→Integer and "req.Addr.City"→String. An unknown method makes GetMethod return
    ''' Nothing, and a repeated path makes Dictionary.Add throw; both end in the catch, which
    ''' returns Nothing.
    ''' </summary>
    Public Function ListParameters(ByVal MethodName As String) As Dictionary(Of String, Type)
        _Exception = Nothing

        Try
            Dim objType = GetServiceType()

            Dim paramList As New Dictionary(Of String, Type)

            ' Paths produced here use the same naming that GetParamValue and GetObjectValue later
            ' match against the configured ParameterName values.
            For Each currParam In objType.GetMethod(MethodName).GetParameters()
                GetParameterDef(currParam, paramList)
            Next
            Return paramList
        Catch ex As Exception
            Events.Raise(EventTypes.Error, $"Library.WebServices.GetParameters ({_CurrentConfig.ServiceName}/{MethodName})",
                         ex.ToString, EventCodes.WS_Exception)
            _Exception = ex
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the MockServiceRole setting, or a fixed default when it is not set.
    ''' </summary>
    Public Shared Function GetMockServiceAccessList() As String
        Return Settings.GetSetting(Of String)("Lorvavex.Services.MockServiceRole", "-99999")
    End Function

    ''' <summary>
    ''' Runs the configured method and wraps the outcome in a ServiceReturn. With runInTestMode each
    ''' parameter's TestValue is sent as is; otherwise ParameterValue is resolved through GetValue.
    ''' Mock content can short-circuit the network call. WebExceptions become status codes, and
    ''' other errors become a 500 text result unless ThrowErrorOnException asks for a rethrow.
    ''' </summary>
    Public Function ExecuteService(Optional runInTestMode As Boolean = False) As ServiceReturn
        _Exception = Nothing

        ' Defaults assume success (200, object format); only the error handlers below overwrite
        ' them.
        Dim result As New ServiceReturn() With {.HttpStatusCode = 200, .ReturnFormat = ServiceReturn.ReturnType.Object}
        Try
            Dim retParams As New Dictionary(Of String, Type)

            WriteTraceInfo($"SOAPServices", $"StartExecution URL:{_Configuration.Url}")

            'If the service instance has not been created use reflection to create it and store it.
            'this is especially important to deal with the multithreading issues. We first synchronize
            'the calls by lock flag and then we double check whether it was not previously created by the
            'another thread.
            Dim serviceInstance As Object
            Dim execMethod As MethodInfo
            SyncLock _LoadLock
                ' Method lookups use upper-cased method names as keys, so the check and the read
                ' below agree regardless of how the caller cased MethodName.
                If _CurrentConfig.Instance Is Nothing OrElse
                   _CurrentConfig.MethodAssemblies Is Nothing OrElse
                   Not _CurrentConfig.MethodAssemblies.ContainsKey(_Configuration.MethodName.ToUpper) Then
                    LoadServiceInstance()
                End If

                'if the current parameter expects an object add all its properties to signature and load its values
                'in case the parameter value is a single value, simply pass the value to the parameter.
                serviceInstance = _CurrentConfig.Instance
                ' When the proxy has no method of that name, the stored MethodInfo is Nothing, and
                ' the later GetParameters call fails into the general catch, giving a 500 result.
                execMethod = _CurrentConfig.MethodAssemblies(_Configuration.MethodName.ToUpper)
            End SyncLock

            ' Mock path: taken only when UseMock is on, MockReturn has content and the
            ' MockServiceRole setting is non-empty. It returns without contacting the service, but
            ' the proxy must still have loaded because the method lookup above already ran.
            If _Configuration.UseMock AndAlso
               Not String.IsNullOrWhiteSpace(_Configuration.MockReturn) AndAlso
               Not String.IsNullOrWhiteSpace(Settings.GetSetting(Of String)("Lorvavex.Services.MockServiceRole", String.Empty)) Then
                Try
                    Dim xmlContent = _Configuration.MockReturn
                    ' With ReturnAsXML the mock text is returned unchanged, and each XPath
                    ' reported by XMLTools becomes a String-typed return property.
                    If _Configuration.ReturnAsXML Then
                        Dim xmlDoc As New XmlDocument
                        ' When the PreventXXEReferences setting is on, the document gets no
                        ' resolver, so external references in the mock XML are not fetched.
                        If Settings.GetSetting(Of Boolean)("Lorvavex.Security.PreventXXEReferences", False) Then
                            xmlDoc.XmlResolver = Nothing
                        End If
                        xmlDoc.LoadXml(xmlContent)

                        For Each item In XMLTools.GetXPath(xmlDoc)
                            retParams.Add(item, GetType(String))
                        Next
                        result.ReturnContent = xmlContent
                    Else
                        'first we generate the object that matches the return type for the web service
                        result.ReturnContent = GetMethodReturn(execMethod.ReturnType, xmlContent)

                        'then we create the return parameter list to avoid reflection downstream
                        Dim objReturnProps = Objects.GetPropertyList(result.ReturnContent)

                        For Each currProp In objReturnProps.Keys
                            retParams.Add(currProp, objReturnProps(currProp))
                        Next
                    End If
                    result.ReturnProperties = retParams

                    WriteTraceInfo($"SOAPServices", $"Returned MOCK result [{_Configuration.Url}]")
                    Return result
                Catch ex As Exception
                    ' Any mock failure is rethrown with the mock text appended under a 32-dash
                    ' rule; the outer general catch then raises it as an event and returns it as a
                    ' 500 result unless ThrowErrorOnException is set.
                    Dim sb As New System.Text.StringBuilder
                    sb.AppendLine("ERROR MOCKING SOAP RESPONSE")
                    sb.AppendLine(String.Join("", Enumerable.Repeat("-", 32)))
                    sb.AppendLine(_Configuration.MockReturn)
                    Throw New ApplicationException(sb.ToString, ex)
                End Try

            End If

            ' Arguments follow the method's declared parameter order; the array is Nothing when no
            ' parameters are configured or the method declares none.
            Dim execParamList = GetExecParameters(execMethod.GetParameters, runInTestMode)


            ' Each call gets its own proxy created from the cached instance's type; the cached
            ' instance only supplies the type and the Timeout that LoadServiceInstance may have
            ' set.
            Dim returnProxy As SoapHttpClientProtocol = CType(Activator.CreateInstance(serviceInstance.GetType), SoapHttpClientProtocol)
            returnProxy.Timeout = CType(serviceInstance, SoapHttpClientProtocol).Timeout
            If Not String.IsNullOrWhiteSpace(_Configuration.UserAgent) Then returnProxy.UserAgent = _Configuration.UserAgent
            ' Sets the certificate callback and TLS flags on ServicePointManager, which affects
            ' every request in the process, not just this proxy.
            InitializeServiceManager()

            Dim returnContent As Object

            ' The authentication type decides how credentials travel; WSSE skips the proxy's own
            ' invocation and posts a hand-built envelope to the proxy's URL.
            Select Case _Configuration.AuthenticationType
                Case ServiceAuthenticationType.Basic
                    returnProxy.AllowAutoRedirect = True

                    Dim cred As New NetworkCredential(_Configuration.UserName, _Configuration.UserPWD)
                    returnProxy.Credentials = cred
                    returnProxy.Credentials.GetCredential(New Uri(returnProxy.Url), "Basic")
                    returnProxy.PreAuthenticate = True

                    returnContent = execMethod.Invoke(returnProxy, execParamList)
                Case ServiceAuthenticationType.None, ServiceAuthenticationType.WindowsAuthentication
                    ' None and WindowsAuthentication are treated alike: both send the process's
                    ' default network credentials.
                    returnProxy.Credentials = CredentialCache.DefaultNetworkCredentials
                    returnProxy.PreAuthenticate = True

                    returnContent = execMethod.Invoke(returnProxy, execParamList)
                Case ServiceAuthenticationType.WSSE
                    returnContent = ExecuteWSSEService(execMethod, returnProxy, execParamList)
                Case Else
                    returnContent = execMethod.Invoke(returnProxy, execParamList)
            End Select

            WriteTraceInfo($"SOAPServices", $"EndedExecution URL:{_Configuration.Url}")
            ' ReturnAsXML serializes the result object into XML named after the method and lists
            ' its XPaths as String properties; otherwise the object itself is returned with its
            ' property map from Objects.GetPropertyList.
            If _Configuration.ReturnAsXML Then
                Dim returnXML = Objects.ConvertObjectToXML(returnContent, _Configuration.MethodName)
                Dim xmlDoc As New XmlDocument
                xmlDoc.LoadXml(returnXML)

                For Each item In XMLTools.GetXPath(xmlDoc)
                    retParams.Add(item, GetType(String))
                Next
                result.ReturnContent = returnXML
            Else
                result.ReturnContent = returnContent
                'then we create the return parameter list to avoid reflection downstream
                Dim objReturnProps = Objects.GetPropertyList(returnContent)

                For Each currProp In objReturnProps.Keys
                    retParams.Add(currProp, objReturnProps(currProp))
                Next
            End If
            result.ReturnProperties = retParams

        Catch ex As WebException
            ' HTTP failures are traced only, never raised as error events and never rethrown,
            ' whatever ThrowErrorOnException says.
            WriteTraceInfo($"SOAPServices", $"WebException URL:{_Configuration.Url}{vbCrLf}{ex.ToString}")

            ' Inside a Catch, ex is never Nothing, so this always starts at -1 and is replaced
            ' only when the error carries an HTTP response.
            result.HttpStatusCode = If(ex Is Nothing, 0, -1)
            Dim response As HttpWebResponse = TryCast(ex.Response, HttpWebResponse)
            If response IsNot Nothing AndAlso response.StatusCode > 0 Then
                result.HttpStatusCode = response.StatusCode
                result.ReturnFormat = ServiceReturn.ReturnType.Text
                Try
                    ' The body is read only when ContentLength is positive, and read errors are
                    ' swallowed so the status code still comes back.
                    If response.ContentLength > 0 Then
                        Using myStreamReader As New StreamReader(response.GetResponseStream, True)
                            result.ReturnContent = myStreamReader.ReadToEnd
                        End Using
                    End If
                Catch
                End Try
            End If
            ' Closing the error response releases its connection.
            ex.Response?.Close()
        Catch ex As Exception
            ' Every other error is raised as an event; without ThrowErrorOnException it becomes a
            ' 500 result whose text is the full exception.
            Events.Raise(EventTypes.Error, $"Library.WebServices.GetParameters ({_CurrentConfig.ServiceName}/{_Configuration.MethodName})",
                        ex.ToString, EventCodes.WS_Exception)
            If _Configuration.ThrowErrorOnException Then Throw ex

            result.HttpStatusCode = 500
            result.ReturnFormat = ServiceReturn.ReturnType.Text
            result.ReturnContent = ex.ToString
        End Try

        Return result
    End Function
#End Region

#Region "Private Methods"
    ''' <summary>
    ''' Creates an empty instance of the method's return type and fills it from the mock XML, so
    ''' mock results have the same shape as real ones.
    ''' </summary>
    Private Function GetMethodReturn(objType As Type, mockXMLValues As String) As Object
        Dim objReturn = Objects.GetObjectFromType(objType)

        Objects.PopulateObjectFromXML(objReturn, mockXMLValues)

        Return objReturn
    End Function
    ''' <summary>
    ''' Builds the argument array for Invoke and traces the count and the joined values.
    ''' </summary>
    Private Function GetExecParameters(paramDefs As IEnumerable(Of ParameterInfo), runInTestMode As Boolean) As Object()
        WriteTraceInfo($"SOAPServices", $"Loading Parameters URL:{_Configuration.Url}")

        If _Configuration.Parameters Is Nothing OrElse Not paramDefs?.Any Then
            WriteTraceInfo($"SOAPServices", $"TotalParameters URL:{_Configuration.Url} >> 0")
            Return Nothing
        End If
        WriteTraceInfo($"SOAPServices", $"TotalParameters URL:{_Configuration.Url} >> {paramDefs.Count}")

        ' Each declared parameter is resolved on its own; a parameter with no matching
        ' configuration entry becomes Nothing in the array.
        Dim execParamList = paramDefs.Select(Function(p) GetParamValue(p, runInTestMode)).ToArray

        ' The trace is wrapped in Try so that a failing ToString on an argument only raises an
        ' event and does not stop the call.
        Try
            WriteTraceInfo($"SOAPServices", $"Parameters URL:{_Configuration.Url} >> {String.Join("|", execParamList)}")
        Catch ex As Exception
            Events.Raise(EventTypes.Error, $"SOAPServices", ex.ToString, EventCodes.WS_Execution)
        End Try

        Return execParamList
    End Function
    ''' <summary>
    ''' Object parameters are built property by property through GetObjectValue; simple ones are
    ''' matched by name, ignoring case, against the configured parameters. When the resolved value
    ''' is Nothing, the AllowNullParams setting decides between Nothing and a default (0 or False
    ''' for value types, empty string for others). Example: the value "5" for an Integer parameter
    ''' converts to 5, but a blank value is passed on as a string, Convert.ChangeType fails, and the
    ''' catch returns Nothing.
    ''' </summary>
    Private Function GetParamValue(paramInfo As ParameterInfo, runInTestMode As Boolean) As Object
        Try
            If Objects.IsObjectType(paramInfo.ParameterType) Then
                ' GetObjectValue returns an instance of exactly this type, so ChangeType hands it
                ' back unchanged.
                Return Convert.ChangeType(GetObjectValue(paramInfo, runInTestMode), paramInfo.ParameterType)
            Else
                Dim retVal = _Configuration.Parameters.Where(Function(p) p.ParameterName.Equals(paramInfo.Name, StringComparison.InvariantCultureIgnoreCase)).Select(Function(p) p).FirstOrDefault

                If retVal IsNot Nothing Then
                    Dim paramValue = retVal.TestValue
                    ' Test mode sends the literal TestValue; otherwise ParameterValue may be
                    ' replaced by a context value in GetValue.
                    If Not runInTestMode Then
                        paramValue = GetValue(retVal.ParameterValue)
                    End If

                    If paramValue Is Nothing Then
                        If Settings.GetSetting(Of Boolean)("Lorvavex.Services.AllowNullParams", False) Then
                            'When AllowNullParams is True then return NULL
                            Return Nothing
                        Else
                            If paramInfo.ParameterType.IsValueType Then
                                Return Activator.CreateInstance(paramInfo.ParameterType)
                            Else
                                Return String.Empty
                            End If
                        End If
                    Else
                        Return Convert.ChangeType(paramValue, paramInfo.ParameterType)
                    End If
                End If
            End If
        Catch ex As Exception
            Events.Raise(EventTypes.Exception, "SOAPService.GetParamValue", ex.ToString, EventCodes.WS_Execution)
        End Try

        Return Nothing
    End Function
    ''' <summary>
    ''' Builds the top-level object for a parameter: each declared property is looked up as
    ''' "param.Property", ignoring case, and nested objects are delegated to GetPropertyValue
    ''' starting at depth 1. A configured entry whose value resolves to Nothing leaves the property
    ''' as created.
    ''' </summary>
    Private Function GetObjectValue(paramInfo As ParameterInfo, runInTestMode As Boolean) As Object
        Dim objValue As Object = Objects.GetObjectFromType(paramInfo.ParameterType)

        For Each objProperty In CType(paramInfo.ParameterType, TypeInfo).DeclaredProperties
            Dim paramPath = $"{paramInfo.Name}.{objProperty.Name}"

            Dim retValue As Object = Nothing
            If Objects.IsObjectType(objProperty.PropertyType) Then
                Dim currValue = GetPropertyValue(objProperty, runInTestMode, 1, paramPath)
                If currValue IsNot Nothing Then
                    retValue = Convert.ChangeType(currValue, objProperty.PropertyType)
                End If
                'If the property has a type simply get its defined property value
                ' check if the parameter is set in the configuration
            Else
                Dim paramProperty = _Configuration.Parameters.
                                Where(Function(p) p.ParameterName.Equals(paramPath, StringComparison.InvariantCultureIgnoreCase)).
                                Select(Function(p) p).
                                FirstOrDefault
                If paramProperty IsNot Nothing Then

                    Dim paramValue = paramProperty.TestValue
                    If Not runInTestMode Then
                        paramValue = GetValue(paramProperty.ParameterValue)
                    End If
                    If paramValue IsNot Nothing Then
                        retValue = Convert.ChangeType(paramValue, objProperty.PropertyType)
                    End If
                Else
                    ' Simple properties with no configuration entry get an empty string for String
                    ' and a default-constructed value otherwise, such as 0 for Integer.
                    retValue = If(objProperty.PropertyType Is GetType(String), String.Empty, Activator.CreateInstance(objProperty.PropertyType))
                End If
            End If
            ' Sets the property by name on the runtime type of the new instance.
            If retValue IsNot Nothing Then objValue.GetType.GetProperty(objProperty.Name).SetValue(objValue, retValue)
        Next

        Return objValue
    End Function
    ''' <summary>
    ''' Same filling rules as GetObjectValue one level deeper, but GetProperties also includes
    ''' inherited public properties. Past depth 10 it returns Nothing, so that property stays unset
    ''' and self-referencing types cannot recurse forever. Example: rootPath "req.Addr" with
    ''' property City is matched against "req.Addr.City".
    ''' </summary>
    Private Function GetPropertyValue(objPropertyInfo As PropertyInfo, runInTestMode As Boolean, depthCount As Integer, Optional rootPath As String = Nothing) As Object
        If depthCount > 10 Then Return Nothing

        Dim objValue As Object = Objects.GetObjectFromType(objPropertyInfo.PropertyType)

        For Each objProperty In objPropertyInfo.PropertyType.GetProperties
            Dim paramPath = $"{rootPath}.{objProperty.Name}"

            Dim retValue As Object = Nothing
            If Objects.IsObjectType(objProperty.PropertyType) Then
                Dim currValue = GetPropertyValue(objProperty, runInTestMode, depthCount + 1, paramPath)
                If currValue IsNot Nothing Then
                    retValue = Convert.ChangeType(currValue, objProperty.PropertyType)
                End If
                'If the property has a type simply get its defined property value
                ' check if the parameter is set in the configuration
            Else
                Dim paramProperty = _Configuration.Parameters.
                                Where(Function(p) p.ParameterName.Equals(paramPath, StringComparison.InvariantCultureIgnoreCase)).
                                Select(Function(p) p).
                                FirstOrDefault
                If paramProperty IsNot Nothing Then

                    Dim paramValue = paramProperty.TestValue
                    If Not runInTestMode Then
                        paramValue = GetValue(paramProperty.ParameterValue)
                    End If
                    If paramValue IsNot Nothing Then
                        retValue = Convert.ChangeType(paramValue, objProperty.PropertyType)
                    End If
                Else
                    retValue = If(objProperty.PropertyType Is GetType(String), String.Empty, Activator.CreateInstance(objProperty.PropertyType))
                End If
            End If
            If retValue IsNot Nothing Then objValue.GetType.GetProperty(objProperty.Name).SetValue(objValue, retValue)
        Next

        Return objValue
    End Function
    Private Sub Initialize()
        Dim url = _Configuration.Url
        Dim urlParam = If(_Configuration.Url.Contains("?"), "&", "?")

        ' Case-insensitive: an http or https URL whose query contains the whole word WSDL or
        ' SINGLEWSDL.
        Dim testRegex = "(?is)^http(s){0,1}://[\w]{2,}.+\?.*(?:\b(?<wsdl>(?:WSDL|SINGLEWSDL))\b)"
        If Not Regex.IsMatch(url, testRegex) Then
            If url.ToUpperInvariant.EndsWith(".SVC") Then
                url = url & $"{urlParam}singleWsdl"
            Else
                url = url & $"{urlParam}WSDL"
            End If
        End If

        LoadService(url)
    End Sub
    ''' <summary>
    ''' Looks up the cache under the lock and compiles only on a miss; since the download and
    ''' compilation run while the shared lock is held, loads of different services wait for one
    ''' another.
    ''' </summary>
    Private Sub LoadService(serviceURL As String)
        ' Created outside the Try, so a malformed URL throws from the constructor instead of being
        ' stored in Exception.
        Dim targetURI As New Uri(serviceURL)
        Try
            Dim retURL = targetURI.ToString.ToUpper.Trim
            SyncLock _LoadLock
                If _LoadedServices IsNot Nothing AndAlso _LoadedServices.ContainsKey(retURL) Then
                    _CurrentConfig = _LoadedServices(retURL)
                Else
                    CreateServiceProxy(serviceURL)
                End If
            End SyncLock
        Catch ex As Exception
            Events.Raise(EventTypes.Exception, $"Library.Services.SOAP.LoadService ({targetURI.ToString})",
                         ex.ToString, EventCodes.WS_Exception)
            _Exception = ex
        End Try
    End Sub
    ''' <summary>
    ''' Process-wide settings: the callback accepts a certificate only when there are no policy
    ''' errors. DisableTLS1.0 replaces the protocol set with TLS 1.1 and 1.2, and the two Enable
    ''' settings add their flag to whatever is already set, so applying Disable first means neither
    ''' Enable can bring TLS 1.0 back.
    ''' </summary>
    Private Sub InitializeServiceManager()
        ServicePointManager.ServerCertificateValidationCallback = AddressOf SSLResult

        If Settings.GetSetting(Of Boolean)("Lorvavex.Services.DisableTLS1.0", False) Then
            System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls11 Or System.Net.SecurityProtocolType.Tls12
        End If

        If Settings.GetSetting(Of Boolean)("Lorvavex.Services.EnableTLS11", False) Then
            ServicePointManager.SecurityProtocol = ServicePointManager.SecurityProtocol Or System.Net.SecurityProtocolType.Tls11
        End If

        If Settings.GetSetting(Of Boolean)("Lorvavex.Services.EnableTLS12", False) Then
            ServicePointManager.SecurityProtocol = ServicePointManager.SecurityProtocol Or System.Net.SecurityProtocolType.Tls12
        End If
    End Sub
    ''' <summary>
    ''' Gets the WSDL from inline WSDLContent encoded as UTF-8, or downloads it with a second
    ''' attempt if the first returns Nothing. The flag passed to GetURLStream only affects its
    ''' WebRequest fallback, because the HttpClient attempt always uses the configured
    ''' authentication type.
    ''' </summary>
    Private Sub CreateServiceProxy(serviceURL As String)
        Try
            _Exception = Nothing

            InitializeServiceManager()
            Dim wsdlStream As Stream

            If Not String.IsNullOrWhiteSpace(_Configuration.WSDLContent) Then
                wsdlStream = New MemoryStream(Encoding.GetEncoding("UTF-8").GetBytes(_Configuration.WSDLContent))
            Else
                wsdlStream = GetURLStream(serviceURL, True)
                If wsdlStream Is Nothing Then wsdlStream = GetURLStream(serviceURL, False)
            End If

            ' If both downloads returned Nothing, ServiceDescription.Read fails and the error
            ' lands in the catch below.
            Using wsdlStream
                LoadServiceStream(wsdlStream, serviceURL)
            End Using
        Catch ex As Exception
            Events.Raise(EventTypes.Error, $"Library.WebServices.LoadService ({serviceURL})",
                         ex.ToString, EventCodes.WS_Execution)
            _Exception = ex
        End Try
    End Sub
    ''' <summary>
    ''' Parses the WSDL, pulls in external schemas, generates client proxy code, compiles it in
    ''' memory and stores the result as the current, cached configuration.
    ''' </summary>
    Private Sub LoadServiceStream(wsdlStream As Stream, serviceURL As String)
        WriteTraceInfo($"SOAP LoadServiceStream", $"URL:{serviceURL}")

        Dim sd = ServiceDescription.Read(wsdlStream)
        Dim newServiceDescription As New ServiceDescriptionImporter
        newServiceDescription.AddServiceDescription(sd, String.Empty, String.Empty)
        newServiceDescription.Style = ServiceDescriptionImportStyle.Client
        newServiceDescription.CodeGenerationOptions = CodeGenerationOptions.GenerateProperties

        'Now we're going to adjust the imports file and add any missing schemas
        For Each publicSchema In sd.Types.Schemas
            ' Each include or import in the embedded schemas is fetched and added to the importer;
            ' failures are only warnings, so one unreachable schema does not stop the import.
            For Each includedSchema In CType(publicSchema, XmlSchema).Includes

                Try
                    Dim currSchemaEnabled = TryCast(includedSchema, XmlSchemaExternal)

                    If currSchemaEnabled IsNot Nothing Then
                        Dim loadSchemaUrl As New Uri(New Uri(serviceURL), currSchemaEnabled.SchemaLocation)

                        Dim includeSchemaStream As Stream = GetURLStream(loadSchemaUrl.ToString, True)
                        If includeSchemaStream Is Nothing Then includeSchemaStream = GetURLStream(loadSchemaUrl.ToString, False)

                        Using includeSchemaStream
                            newServiceDescription.Schemas.Add(XmlSchema.Read(includeSchemaStream, Nothing))
                        End Using
                    End If
                Catch ex As Exception
                    Events.Raise(EventTypes.Warning, "Library.WebServices.LoadServiceStream ()",
                                 ex.ToString, EventCodes.WS_Exception)
                End Try
            Next
        Next

        ' The namespace has no name, so the generated proxy class name equals the service name
        ' that GetServiceType looks up.
        Dim ns = New CodeDom.CodeNamespace
        Dim ccu = New CodeDom.CodeCompileUnit
        ccu.Namespaces.Add(ns)

        ' SOAP 1.2 bindings are tried first, SOAP 1.1 next; if neither generates methods the
        ' exception ends in CreateServiceProxy's catch.
        newServiceDescription.ProtocolName = "Soap12"
        Dim sdiWarnings = newServiceDescription.Import(ns, ccu)

        If sdiWarnings = ServiceDescriptionImportWarnings.NoCodeGenerated OrElse sdiWarnings = ServiceDescriptionImportWarnings.NoMethodsGenerated Then
            newServiceDescription.ProtocolName = "Soap"
            sdiWarnings = newServiceDescription.Import(ns, ccu)
        End If

        If sdiWarnings = ServiceDescriptionImportWarnings.NoCodeGenerated OrElse sdiWarnings = ServiceDescriptionImportWarnings.NoMethodsGenerated Then
            Throw New Exception($"Methods not found for webservice called from {serviceURL}.")
        End If

        ' The generated Visual Basic source is compiled in memory against System, System.Xml,
        ' System.Web.Services and System.Data, and warnings do not fail the build.
        Dim scnew As New System.IO.StringWriter(System.Globalization.CultureInfo.CurrentCulture)
        Dim VBnew As New Microsoft.VisualBasic.VBCodeProvider
        VBnew.GenerateCodeFromNamespace(ns, scnew, Nothing)

        Dim params As New CodeDom.Compiler.CompilerParameters(New String() {"System.dll", "System.Xml.dll", "System.Web.Services.dll", "System.Data.dll"})
        params.GenerateExecutable = False
        params.GenerateInMemory = True	' True = compiles to memory
        params.TreatWarningsAsErrors = False
        params.WarningLevel = 4	' warning levels: 4=most, 0=least

        Dim results As New CodeDom.Compiler.CompilerResults(Nothing)
        results = VBnew.CompileAssemblyFromSource(params, New String() {scnew.ToString()})

        'Setting the new service configuration    
        _CurrentConfig = New ServiceConfig With {
                        .ServiceAssembly = results.CompiledAssembly,
                        .ServiceName = sd.Services(0).Name,
                        .URL = serviceURL
                    }

        ' LoadMethods needs ServiceAssembly and ServiceName already set, because GetServiceType
        ' reads them; SaveCurrentConfig then caches the entry.
        LoadMethods()

        SaveCurrentConfig()
    End Sub
    ''' <summary>
    ''' Lists the public instance methods declared on the proxy class itself, so inherited
    ''' SoapHttpClientProtocol members are left out.
    ''' </summary>
    Private Sub LoadMethods()
        Dim methodArray = GetServiceType.GetMethods(BindingFlags.IgnoreCase Or _
             BindingFlags.DeclaredOnly Or _
             BindingFlags.Instance Or _
             BindingFlags.Public Or _
             BindingFlags.InvokeMethod)

        _CurrentConfig.MethodsList = New List(Of String)

        For i = 0 To UBound(methodArray)
            _CurrentConfig.MethodsList.Add(methodArray(i).Name)
        Next
    End Sub
    ''' <summary>
    ''' Downloads a WSDL or schema with HttpClient, using Windows default credentials or Basic
    ''' credentials according to AuthenticationType. A failing status raises an event and throws
    ''' into the catch, and an empty body falls through; in every non-returning case the WebRequest
    ''' fallback runs.
    ''' </summary>
    Private Function GetURLStream(requestURL As String, useAuthentication As Boolean) As Stream
        Try
            WriteTraceInfo("SOAP GetURLStream", $"URL:{requestURL}")

            Dim request = New Net.Http.HttpRequestMessage(Net.Http.HttpMethod.Get, requestURL)
            Dim authHandler As New Net.Http.HttpClientHandler()
            If _Configuration.AuthenticationType = ServiceAuthenticationType.WindowsAuthentication Then
                authHandler = New Net.Http.HttpClientHandler With {.UseDefaultCredentials = True}
            ElseIf _Configuration.AuthenticationType = ServiceAuthenticationType.Basic Then
                Dim cred As New NetworkCredential(_Configuration.UserName, _Configuration.UserPWD)
                authHandler = New Net.Http.HttpClientHandler With {.Credentials = cred}
            End If

            InitializeServiceManager()

            If Not String.IsNullOrWhiteSpace(_Configuration.UserAgent) Then
                request.Headers.UserAgent.Add(New Net.Http.Headers.ProductInfoHeaderValue(_Configuration.UserAgent))
            End If

            Using client = New Net.Http.HttpClient(authHandler)
                WriteTraceInfo("SOAP GetURLStream", "SendRequest")

                ' .Result blocks until the response arrives; faults come wrapped in an
                ' AggregateException, which the catch handles like any other error.
                Dim response = client.SendAsync(request).Result
                If response Is Nothing Then
                    Throw New Exception("No response received for service execution")
                End If

                WriteTraceInfo("SOAP GetURLStream", $"Request return:{response.StatusCode} [{response.IsSuccessStatusCode}]")
                Dim contentStr = If(response.Content?.ReadAsStringAsync().Result, String.Empty)
                If Not response.IsSuccessStatusCode Then
                    Dim errMsg = $"[{CInt(response.StatusCode)}-{response.StatusCode}] {response.ReasonPhrase}: {contentStr} "
                    Events.Raise(EventTypes.Error, "SOAP", errMsg, EventCodes.WS_BadStatus)

                    Throw New Exception(errMsg)
                End If
                ' SendAsync buffers the whole body by default, so this stream has a known Length
                ' for the emptiness check.
                Dim returnStream As Stream = response.Content?.ReadAsStreamAsync().Result

                'in case the return is unsucessful then we go ahead and try the web request the old 
                'preferred approach to get the result
                If returnStream IsNot Nothing AndAlso returnStream.Length > 0 Then Return returnStream
            End Using
        Catch ex As Exception
            _Exception = ex

            Events.Raise(EventTypes.Error, $"Library.WebServices.LoadService ({requestURL}/{useAuthentication})",
                         ex.ToString, EventCodes.WS_Execution)
        End Try
        Return GetURLStreamWebRequest(requestURL, useAuthentication)
    End Function
    ''' <summary>
    ''' Fallback download with WebRequest. A Basic header is built by hand only when
    ''' useAuthentication is set and the type is Basic; every other case, including the second
    ''' attempt, sends default credentials. Failures are raised as events and stored in Exception,
    ''' and Nothing is returned.
    ''' </summary>
    Private Function GetURLStreamWebRequest(requestURL As String, useAuthentication As Boolean) As Stream
        Try
            WriteTraceInfo("SOAP GetURLStreamWebRequest", $"{requestURL} AUTH:{useAuthentication}")
            InitializeServiceManager()

            Dim request = System.Net.WebRequest.Create(New Uri(requestURL))

            If useAuthentication AndAlso _Configuration.AuthenticationType = ServiceAuthenticationType.Basic Then
                Dim preAuthenticationString = Convert.ToBase64String(Encoding.GetEncoding("UTF-8").GetBytes(_Configuration.UserName & ":" & _Configuration.UserPWD))
                request.Headers.Add("Authorization", "Basic " & preAuthenticationString)
            Else
                request.UseDefaultCredentials = True
            End If
            request.PreAuthenticate = True
            request.Method = "GET"
            request.ContentType = "text/xml"

            Return request.GetResponse.GetResponseStream()
        Catch ex As Exception
            WriteTraceInfo("SOAP GetURLStreamWebRequest", $"ERROR:{ex.ToString}")
            _Exception = ex

            Events.Raise(EventTypes.Error, $"Library.WebServices.LoadService ({requestURL}/{useAuthentication})",
                         ex.ToString, EventCodes.WS_Execution)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Certificate callback installed by InitializeServiceManager; it accepts only certificates
    ''' with no SSL policy errors.
    ''' </summary>
    Private Function SSLResult(ByVal sender As Object, ByVal c As X509Certificate, ByVal chain As X509Chain, ByVal sslPolicyErrors As SslPolicyErrors) As Boolean
        Return sslPolicyErrors = SslPolicyErrors.None
    End Function
#End Region

#Region "WSSE Methods"


    ''' <summary>
    ''' Calls a WSSE-secured operation without using the proxy's own invocation. It takes the
    ''' namespace from the proxy class attributes, maps arguments to "Method.param" keys, posts a
    ''' UsernameToken envelope, then flattens the reply according to XMLLevel. It returns one
    ''' dictionary for a single row, the list for several, and Nothing for none.
    ''' </summary>
    Public Function ExecuteWSSEService(execMethod As MethodInfo, typedInstance As SoapHttpClientProtocol, execParams() As Object) As Object
        Dim execNamespace As String = ""
        Dim execNameOnly = execMethod.Name

        'The attribute set for all WSSE services has the Namespace defined in the 
        'type and not in the URL therefore we can rely on the hardcoded namespace to execute the SOAP call
        For Each attribute As CustomAttributeData In execMethod.ReflectedType.CustomAttributes
            For Each arguments As CustomAttributeNamedArgument In attribute.NamedArguments
                If arguments.MemberName = "Namespace" Then
                    ' When several attributes carry a Namespace argument, the last one found is
                    ' used.
                    execNamespace = arguments.TypedValue.Value
                End If
            Next
        Next

        Dim executionParameterList As New Dictionary(Of String, Object)

        Dim allParameters = execMethod.GetParameters
        If allParameters?.Any Then
            If allParameters.Count = execParams.Count Then
                'we we are here the execution is fine the method has parameters
                'and they were suplied in the call
                Dim p As Integer
                For Each currParam In allParameters
                    ' Keys such as "GetOrder.orderId" let CreateSoapBodyString nest each parameter
                    ' element inside the method element.
                    executionParameterList.Add($"{execNameOnly}.{currParam.Name}", execParams(p))
                    p += 1
                Next
            Else
                ' A count mismatch only raises an event; the envelope is then sent with no
                ' parameters.
                Events.Raise(EventTypes.Exception, "SOAP WSSE Execution",
                         "The number of declared parameters does not match the number of supplied parameters!",
                         EventCodes.WS_Execution)
            End If
        End If

        Dim soapstr = CreateSoapEnvelopeString(_Configuration.UserName, _Configuration.UserPWD, execNamespace, executionParameterList)
        Dim returnString = CallWebService(typedInstance.Url, _Configuration.UserName, _Configuration.UserPWD, soapstr).InnerXml

        Dim returnXMLDocument As New XmlDocument
        If Settings.GetSetting(Of Boolean)("Lorvavex.Security.PreventXXEReferences", False) Then
            returnXMLDocument.XmlResolver = Nothing
        End If
        returnXMLDocument.LoadXml(returnString)

        ' The last child of the reply's document element, normally the SOAP Body.
        Dim returnNode = returnXMLDocument.DocumentElement.LastChild

        'once we get the return XML we need to process it and create a view list.
        Dim returnList As New List(Of Dictionary(Of String, Object))

        ' A blank XMLLevel means level 0. A numeric level counts first-child steps down from the
        ' body, and anything else names the element to collect.
        If String.IsNullOrWhiteSpace(_Configuration.XMLLevel) Then _Configuration.XMLLevel = "0"

        ' Passing a string where a Char is expected tests only its first character, so "12" counts
        ' as numeric and CInt then reads 12.
        If Char.IsNumber(_Configuration.XMLLevel) Then
            If CInt(_Configuration.XMLLevel) = 0 Then
                returnList = ProcessXmlRecursive(returnNode.ChildNodes(0))
            Else
                Dim currList = returnNode
                ' Example: level 2 moves from the body to its first child's first child, and each
                ' child of that node becomes one row.
                For p = 1 To CInt(_Configuration.XMLLevel)
                    currList = currList.ChildNodes(0)
                Next

                returnList = ProcessXml(currList)
            End If
        Else
            ' A prefixed name like "tns:Order" keeps only "Order", which ProcessXml then looks up
            ' within the method's namespace.
            If _Configuration.XMLLevel.Contains(":") Then _Configuration.XMLLevel = _Configuration.XMLLevel.Split(":")(1)
            _nodeName = _Configuration.XMLLevel

            returnList = ProcessXml(execNamespace, returnString)
        End If

        Return IIf(returnList.Count > 1, returnList, returnList.FirstOrDefault)
    End Function

    ''' <summary>
    ''' Builds a SOAP 1.1 envelope whose header carries a WS-Security UsernameToken with a
    ''' plain-text password, escaping the username and password for XML. When a namespace is given,
    ''' it is declared as prefix "ns" and every body element uses it. With no parameters the
    ''' envelope has no Body element at all.
    ''' </summary>
    Function CreateSoapEnvelopeString(ByVal username As String, ByVal password As String, ByVal ns As String, ByVal parameters As Dictionary(Of String, Object)) As String
        Dim prefix As String = ""


        If Not String.IsNullOrWhiteSpace(ns) Then
            ns = $"xmlns:ns=""{ns}"""
            prefix = "ns:"
        End If

        Dim sb As New StringBuilder
        sb.AppendLine("<soapenv:Envelope xmlns:soapenv=""http://schemas.xmlsoap.org/soap/envelope/"" " & ns & ">")
        sb.AppendLine("<soapenv:Header d1p1:mustUnderstand=""1"" xmlns:d1p1=""http://www.w3.org/2003/05/soap-envelope"" xmlns=""http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-secext-1.0.xsd"">")
        sb.AppendLine("<wsse:Security xmlns:wsse=""http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-secext-1.0.xsd"">")
        sb.AppendLine("<wsse:UsernameToken>")
        sb.AppendLine("<wsse:Username>" & System.Security.SecurityElement.Escape(username) & "</wsse:Username>")
        sb.AppendLine("<wsse:Password Type=""http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-username-token-profile-1.0#PasswordText"">" & System.Security.SecurityElement.Escape(password) & "</wsse:Password>")
        sb.AppendLine("</wsse:UsernameToken>")
        sb.AppendLine("</wsse:Security>")
        sb.AppendLine("</soapenv:Header>")
        If parameters.Any Then
            sb.Append(CreateSoapBodyString(prefix, parameters))
        End If
        sb.AppendLine("</soapenv:Envelope>")

        Return sb.ToString
    End Function

    ''' <summary>
    ''' Turns dotted keys into nested body elements in two passes: first into a flat list of parent,
    ''' name and value items, then into XML text. The first item is taken as the root (method)
    ''' element.
    ''' </summary>
    Function CreateSoapBodyString(ByVal prefix As String, ByVal parameters As Dictionary(Of String, Object)) As String
        Dim soapItens As New List(Of WebServices.ItemXml)()
        Dim nomePaiAnterior As String = ""

        ' Pass one, for example with keys "Get.id"=5 and "Get.filter.name"="x": it adds (root
        ' Get), (Get, id, 5), (Get, filter, empty) and (filter, name, x); the root is added once,
        ' because later keys find an item whose parent is Get.
        For Each kvp In parameters

            Dim f As Integer = 0
            Dim xmlNames = kvp.Key.Split(".")
            For Each l In xmlNames
                Dim paiAnteriorValue = nomePaiAnterior
                Dim nomePai = l
                ' Only the last segment of a key carries the value; intermediate elements get an
                ' empty string.
                Dim valor = CStr(IIf(f = xmlNames.Length - 1, kvp.Value, ""))

                If String.IsNullOrEmpty(nomePaiAnterior) AndAlso Not soapItens.Any(Function(x) x.Pai = nomePai) Then
                    soapItens.Add(New WebServices.ItemXml With {.Pai = "", .Nome = nomePai, .Valor = ""})
                ElseIf Not soapItens.Any(Function(x) x.Pai = paiAnteriorValue AndAlso x.Nome = nomePai) AndAlso Not String.IsNullOrEmpty(nomePaiAnterior) Then
                    soapItens.Add(New WebServices.ItemXml With {.Pai = paiAnteriorValue, .Nome = nomePai, .Valor = valor})
                End If
                f = f + 1
                nomePaiAnterior = nomePai
            Next
            nomePaiAnterior = ""
        Next

        nomePaiAnterior = ""
        Dim sb As New StringBuilder
        ' Indexing the first item is fine here, since CreateSoapEnvelopeString calls this only
        ' when parameters exist.
        Dim primeiro = soapItens.ElementAt(0)

        sb.AppendLine("<soapenv:Body>")
        sb.AppendLine(String.Format("<{0}{1}>", prefix, primeiro.Nome))


        ' The filter reads nomePaiAnterior live while iterating: in the example, id is written,
        ' then filter with its child name, and finally the (filter, name) item is skipped because
        ' its parent equals the just-written filter. The output is
        ' <ns:Get><ns:id>5</ns:id><ns:filter><ns:name>x</ns:name></ns:filter></ns:Get>.
        For Each item In soapItens.Skip(1).Where(Function(x) x.Pai <> nomePaiAnterior AndAlso x.Valor IsNot Nothing)
            sb.Append(String.Format("<{0}{1}>{2}", prefix, item.Nome, System.Security.SecurityElement.Escape(item.Valor)))

            For Each subItem In soapItens.Where(Function(p) p.Pai = item.Nome)
                If soapItens.Any(Function(p) p.Pai = subItem.Nome) Then
                    sb.AppendLine(String.Format("<{0}{1}>", prefix, subItem.Nome))
                    For Each subP In soapItens.Where(Function(p) p.Pai = subItem.Nome)
                        sb.AppendLine(String.Format("<{0}{1}>{2}</{3}{4}>", prefix, subP.Nome, System.Security.SecurityElement.Escape(subP.Valor), prefix, subP.Nome))
                    Next
                    sb.AppendLine(String.Format("</{0}{1}>", prefix, subItem.Nome))
                    nomePaiAnterior = item.Nome
                Else
                    sb.AppendLine(String.Format("<{0}{1}>{2}</{3}{4}>", prefix, subItem.Nome, System.Security.SecurityElement.Escape(subItem.Valor), prefix, subItem.Nome))
                End If
            Next

            sb.AppendLine(String.Format("</{0}{1}>", prefix, item.Nome))
            nomePaiAnterior = item.Nome
        Next

        sb.AppendLine(String.Format("</{0}{1}>", prefix, primeiro.Nome))
        sb.AppendLine("</soapenv:Body>")
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Posts the envelope as UTF-8 text/xml with the configured user agent and parses the whole
    ''' reply. A non-success status makes GetResponse throw a WebException, which reaches
    ''' ExecuteService's WebException handler because this path is not called through reflection.
    ''' </summary>
    Function CallWebService(ByVal urlAddress As String, ByVal username As String, ByVal password As String, ByVal xml As String) As XmlDocument
        Dim resposta As String = ""

        Dim request As HttpWebRequest = WebRequest.Create(New Uri(urlAddress))
        request.Method = "POST"
        request.ContentType = "text/xml"
        request.UserAgent = _Configuration.UserAgent

        Dim sb As New StringBuilder()
        sb.Append(xml)

        Dim bytes As Byte() = Encoding.UTF8.GetBytes(sb.ToString())
        ' ContentLength has to be set before GetRequestStream opens the body.
        request.ContentLength = bytes.Length
        Using requestStream As Stream = request.GetRequestStream
            requestStream.Write(bytes, 0, bytes.Length)
        End Using

        Dim xmlResult As New XmlDocument


        Try
            Using response As HttpWebResponse = request.GetResponse
                Using sr As StreamReader = New StreamReader(response.GetResponseStream)
                    resposta = sr.ReadToEnd
                    sr.Close()
                End Using
            End Using

            If Settings.GetSetting(Of Boolean)("Lorvavex.Security.PreventXXEReferences", False) Then
                xmlResult.XmlResolver = Nothing
            End If

            xmlResult.LoadXml(resposta)
        Catch ex As Exception
            Throw
        End Try

        Return xmlResult
    End Function

    ''' <summary>
    ''' Walks down first children until it finds nodes shaped like records. A node with several
    ''' children whose first child also has several yields one row per child; a single child with
    ''' several children yields one row, unless the parent is named "SOAP-ENV:Body". Otherwise it
    ''' recurses into the first child, and an empty child list yields Nothing, which ends the walk.
    ''' Errors such as a repeated name within a row are swallowed, returning the rows collected so
    ''' far.
    ''' </summary>
    Function ProcessXmlRecursive(ByVal node As XmlNode) As List(Of Dictionary(Of String, Object))
        Dim retList As New List(Of Dictionary(Of String, Object))

        Try
            If node IsNot Nothing Then
                If node.ChildNodes.Count > 1 Then
                    'it is a list of attributes
                    If node.ChildNodes(0).ChildNodes.Count() > 1 Then
                        Dim currChildNodes = node.ChildNodes
                        _nodeName = currChildNodes(0).LocalName
                        For Each currNode As XmlNode In currChildNodes
                            Dim currNodeValues As New Dictionary(Of String, Object)
                            Dim totalChildItens = currNode.ChildNodes.Count - 1

                            For t = 0 To totalChildItens
                                currNodeValues.Add(currNode.ChildNodes(t).LocalName, currNode.ChildNodes(t).InnerText)
                            Next

                            retList.Add(currNodeValues)
                        Next
                    Else
                        Return ProcessXmlRecursive(node.ChildNodes(0))
                    End If
                Else
                    If node.ParentNode.Name <> "SOAP-ENV:Body" AndAlso node.ChildNodes.Count = 1 AndAlso node.ChildNodes(0).ChildNodes.Count > 1 Then
                        Dim currChildNodes = node.ChildNodes(0).ChildNodes
                        Dim currNodeValues As New Dictionary(Of String, Object)
                        Dim totalChildItens = currChildNodes.Count - 1

                        For t = 0 To totalChildItens
                            currNodeValues.Add(currChildNodes(t).LocalName, currChildNodes(t).InnerText)
                        Next
                        retList.Add(currNodeValues)
                    Else
                        Return ProcessXmlRecursive(node.ChildNodes(0))
                    End If
                End If
            End If
        Catch ex As Exception

        End Try

        Return retList
    End Function

    ''' <summary>
    ''' Makes one row per child of the node, mapping each grandchild's local name to its text. A
    ''' repeated name within a row throws and is rethrown to the caller, and a node without children
    ''' gives an empty list.
    ''' </summary>
    Function ProcessXml(ByVal node As XmlNode) As List(Of Dictionary(Of String, Object))
        Dim retList As New List(Of Dictionary(Of String, Object))()
        Try
            If node IsNot Nothing AndAlso node.HasChildNodes Then
                Dim currChildNodes = node.ChildNodes
                _nodeName = currChildNodes(0).LocalName
                For Each currNode As XmlNode In currChildNodes
                    Dim currNodeValues As New Dictionary(Of String, Object)
                    Dim totalChildItens = currNode.ChildNodes.Count - 1

                    For t = 0 To totalChildItens
                        currNodeValues.Add(currNode.ChildNodes(t).LocalName, currNode.ChildNodes(t).InnerText)
                    Next

                    retList.Add(currNodeValues)
                Next
            End If
        Catch ex As Exception
            Throw
        End Try

        Return retList
    End Function

    ''' <summary>
    ''' Collects every element named XMLLevel in the given namespace at any depth, one row per
    ''' element. Each descendant at any depth adds its name and text, with the namespace prefix
    ''' "{ns}" removed when it matches. Example: with ns "urn:x",
    ''' &lt;Order&gt;&lt;Id&gt;7&lt;/Id&gt;&lt;/Order&gt; gives {"Id": "7"}; a repeated name in one
    ''' row throws.
    ''' </summary>
    Function ProcessXml(ByVal ns As String, ByVal xml As String) As List(Of Dictionary(Of String, Object))
        Dim nsXML As XNamespace
        Dim retList As New List(Of Dictionary(Of String, Object))()
        Try
            nsXML = ns
            Dim xelement = XDocument.Parse(xml)
            Dim elements = xelement.Descendants(nsXML + _Configuration.XMLLevel)

            For Each element In elements
                Dim currRow As New Dictionary(Of String, Object)
                For Each item In element.Descendants
                    Dim name As String

                    If item.Name.ToString.StartsWith("{") Then
                        name = item.Name.ToString.Replace($"{{{ns}}}", "")
                    Else
                        name = item.Name.ToString
                    End If

                    currRow.Add(name, item.Value)
                Next
                retList.Add(currRow)
            Next
        Catch ex As Exception
            Throw
        End Try

        Return retList
    End Function
#End Region

#Region "Parameter Detection Methods"
    ''' <summary>
    ''' The proxy class is named after the service, unless a setting keyed ".WebService." plus the
    ''' service name holds another type name to use instead; Assembly.GetType returns Nothing when
    ''' that name is not found.
    ''' </summary>
    Public Function GetServiceType() As Type
        Dim serviceName = $"Lorvavex.WebService.{_CurrentConfig.ServiceName}"
        If String.IsNullOrWhiteSpace(Settings.GetSetting(Of String)(serviceName, Nothing)) Then
            Return _CurrentConfig.ServiceAssembly.GetType(_CurrentConfig.ServiceName)
        Else
            Return _CurrentConfig.ServiceAssembly.GetType(Settings.GetSetting(Of String)(serviceName, Nothing))
        End If
    End Function

    ''' <summary>
    ''' Top-level object parameters use DeclaredProperties and nested ones use GetProperties, which
    ''' matches how GetObjectValue and GetPropertyValue fill values, so the names listed here line
    ''' up with the ones read there.
    ''' </summary>
    Private Sub GetParameterDef(ByVal paramInfo As ParameterInfo, ByRef paramList As Dictionary(Of String, Type))
        If Objects.IsObjectType(paramInfo.ParameterType) Then
            For Each objProperty In CType(paramInfo.ParameterType, TypeInfo).DeclaredProperties
                Dim paramPath = paramInfo.Name & "." & objProperty.Name

                If Objects.IsObjectType(objProperty.PropertyType) Then
                    GetPropertyDef(paramPath, objProperty, paramList, 1)
                Else
                    paramList.Add(paramPath, objProperty.PropertyType)
                End If
            Next
        Else
            paramList.Add(paramInfo.Name, paramInfo.ParameterType)
        End If
    End Sub

    ''' <summary>
    ''' Stops past depth 10, the same limit as GetPropertyValue, so deeper paths are neither listed
    ''' nor filled.
    ''' </summary>
    Private Sub GetPropertyDef(ByVal paramPrefix As String, ByVal objPropertyInfo As PropertyInfo, ByRef paramList As Dictionary(Of String, Type), ByVal depthCount As Integer)

        If depthCount > 10 Then Exit Sub
        For Each objProperty In objPropertyInfo.PropertyType.GetProperties
            Dim paramPath = paramPrefix & "." & objProperty.Name

            If Objects.IsObjectType(objProperty.PropertyType) Then
                GetPropertyDef(paramPath, objProperty, paramList, depthCount + 1)
            Else
                paramList.Add(paramPath, objProperty.PropertyType)
            End If
        Next

    End Sub
#End Region

#Region "Utility Methods"
    ''' <summary>
    ''' Writes to the ASP.NET request trace when a request is active, and always raises a Trace
    ''' event.
    ''' </summary>
    Private Sub WriteTraceInfo(category As String, message As String)
        If HttpContext.Current IsNot Nothing Then
            HttpContext.Current.Trace.Write(category, message)
        End If
        Events.Raise(EventTypes.Trace, category, message, EventCodes.WS_Execution)
    End Sub
    ''' <summary>
    ''' Stores the current configuration under its trimmed upper-case URL, replacing an existing
    ''' entry. Entries with no methods are kept only when the StoreInvalidServicesReturn setting is
    ''' on. Both callers hold _LoadLock, which protects the shared dictionary.
    ''' </summary>
    Private Sub SaveCurrentConfig()
        If _LoadedServices Is Nothing Then _LoadedServices = New Dictionary(Of String, ServiceConfig)

        ' MethodsList?.Any yields Nothing for a missing list, and OrElse False turns that into
        ' False.
        If Settings.GetSetting(Of Boolean)($"Lorvavex.Services.StoreInvalidServicesReturn", False) OrElse
           (_CurrentConfig.MethodsList?.Any OrElse False) Then
            If _LoadedServices.ContainsKey(_CurrentConfig.URL.ToUpper.Trim) Then
                _LoadedServices(_CurrentConfig.URL.ToUpper.Trim) = _CurrentConfig
            Else
                _LoadedServices.Add(_CurrentConfig.URL.ToUpper.Trim, _CurrentConfig)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Checks again under the lock so that only one thread creates the instance; Monitor locks are
    ''' reentrant, so being entered from ExecuteService's SyncLock does not deadlock. The update is
    ''' written back through SaveCurrentConfig because _CurrentConfig is a copy.
    ''' </summary>
    Private Sub LoadServiceInstance()
        SyncLock _LoadLock
            If _CurrentConfig.Instance Is Nothing OrElse
               _CurrentConfig.MethodAssemblies Is Nothing OrElse
               Not _CurrentConfig.MethodAssemblies.ContainsKey(_Configuration.MethodName.ToUpper) Then

                Dim currServiceType = GetServiceType()
                Dim objInstance = Activator.CreateInstance(currServiceType)
                ' The timeout setting applies to every service and is set through reflection on a
                ' property named Timeout.
                Dim execTimeout = Settings.GetSetting(Of Integer)("WFFramework.Services.ExecutionTimeout", 0)
                If execTimeout > 0 Then
                    'Execution timeout is set in the configuration file regardless of
                    'the type of service being invoked, therefore we set the timeout 
                    'using reflection in the case the object has a timeout property 
                    Dim timeoutProperty = currServiceType.GetProperty("Timeout")
                    timeoutProperty.SetValue(objInstance, execTimeout, Nothing)
                End If

                _CurrentConfig.Instance = objInstance

                ' GetMethod matches the exact name case; the MethodInfo is stored under the
                ' upper-cased name even when it is Nothing.
                Dim execMethod = currServiceType.GetMethod(_Configuration.MethodName)

                If _CurrentConfig.MethodAssemblies Is Nothing Then _CurrentConfig.MethodAssemblies = New Dictionary(Of String, MethodInfo)
                _CurrentConfig.MethodAssemblies.Add(_Configuration.MethodName.ToUpper, execMethod)

                SaveCurrentConfig()
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Blank values come back unchanged. Values containing "%%" or "%#" are resolved by
    ''' ContextManager, and anything else is passed through as a literal string.
    ''' </summary>
    Private Function GetValue(paramValue As String) As Object
        Dim currValue As Object

        If String.IsNullOrWhiteSpace(paramValue) Then
            currValue = paramValue
        Else
            If paramValue.Contains("%%") OrElse paramValue.Contains("%#") Then
                currValue = ContextManager.GetContextValue(paramValue)
            Else
                currValue = paramValue
            End If
        End If

        Return currValue
    End Function
#End Region

#Region "Subclasses"
    ''' <summary>
    ''' Assigning this structure copies it, but its reference fields (assembly, list, instance,
    ''' dictionary) stay shared between copies; entries added to MethodAssemblies are therefore
    ''' visible through the cache at once, while replacing a field is not.
    ''' </summary>
    Private Structure ServiceConfig
        Public URL As String
        Public ServiceAssembly As [Assembly]
        Public ServiceName As String
        Public MethodsList As List(Of String)
        Public Instance As Object
        Public MethodAssemblies As Dictionary(Of String, MethodInfo)
    End Structure
#End Region
End Class
End Namespace
