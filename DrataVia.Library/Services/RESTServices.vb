' Runs one configured HTTP call and turns the answer into a ServiceReturn. ExecuteService either
' returns the configured mock or does the full call. It resolves parameter values, substitutes
' {name} placeholders in the URL and body, and sends the leftover parameters as a query string or
' form body. It then adds headers and credentials, sends the request synchronously, and passes a
' successful response to GetReturnValue. AddProperties flattens JSON into a map from dotted paths
' to value types, for mock and real results alike. ServiceConfigurationBase holds the shared
' settings and refuses blocked endpoints when Endpoint is set.
Imports System.ComponentModel.Composition
Imports System.Linq.Expressions
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Text
Imports System.Text.RegularExpressions
Imports DrataVia.Monitoring
Imports System.Web

Namespace Services
Public Class RESTServices
 ''' <summary>
 ''' Compared exactly, ignoring case, so a content type with a charset suffix is not treated as form
 ''' data.
 ''' </summary>
 Const FORM_URLENCODED_CONTENTTYPE As String = "application/x-www-form-urlencoded"
 Const CONTENTTYPE As String = "Content-Type"

 Public Sub New(ByVal execConfig As RESTConfiguration)
  _Configuration = execConfig
 End Sub

 ''' <summary>
 ''' Defaults to "-99999" here, while ExecuteService reads the same setting with an empty default to
 ''' decide whether mocking is allowed.
 ''' </summary>
 Public Shared Function GetMockServiceAccessList() As String
  Return Settings.GetSetting(Of String)("Lorvavex.Services.MockServiceRole", "-99999")
 End Function

 Private _Configuration As RESTConfiguration

 Public Function ExecuteService(Optional runInTestMode As Boolean = False) As ServiceReturn

  Try

   ' The mock is used only when the configuration asks for it, has mock text, and the mock-role
   ' setting is not blank. No request is sent in that case.
   If _Configuration.UseMock AndAlso
    Not String.IsNullOrWhiteSpace(_Configuration.MockReturn) AndAlso
    Not String.IsNullOrWhiteSpace(Settings.GetSetting(Of String)("Lorvavex.Services.MockServiceRole", String.Empty)) Then
    Try
     Dim nextList As Dictionary(Of String, Type) = New Dictionary(Of String, Type)
     Dim mockData As String = Me._Configuration.MockReturn
     ' JObject.Parse needs an object, so a top-level array is wrapped. For example, "[1,2]"
     ' becomes {"item":[1,2]} and yields property "[item]" typed Int64. ReturnContent keeps the
     ' unwrapped text.
     If mockData.StartsWith("[") Then mockData = $"{{""item"":{mockData}}}"
     AddProperties(JObject.Parse(mockData), nextList)

     WriteTraceInfo($"Returned MOCK result [{_Configuration.Url}]")
     Return New ServiceReturn With {
      .HttpStatusCode = 200,
      .ReturnFormat = ServiceReturn.ReturnType.JSON,
      .ReturnContent = _Configuration.MockReturn,
      .ReturnProperties = nextList
       }

    Catch ex As Exception
     Dim message = New System.Text.StringBuilder
     message.AppendLine("ERROR MOCKING REST RESPONSE")
     message.AppendLine(String.Join("", Enumerable.Repeat("-", 32)))
     message.AppendLine(_Configuration.MockReturn)

     ' Invalid mock JSON is rethrown with the mock text attached, and the outer catch handles it
     ' next.
     Throw New ApplicationException(message.ToString(), ex) 'Throw an exception containing the result value.
    End Try
   End If


   WriteTraceInfo($"Start Executing [{_Configuration.Url}] TESTMODE={runInTestMode}")
   If _Configuration Is Nothing OrElse String.IsNullOrWhiteSpace(_Configuration.Url) Then Throw New Exception("The service endpoint is not defined!")

   Dim paramList As Dictionary(Of String, String) = New Dictionary(Of String, String)

   ' In test mode each parameter takes its TestValue. Otherwise GetValue resolves it. Parameters
   ' with blank names are skipped. Names are keyed case-sensitively, and a repeated name keeps the
   ' last value.
   If _Configuration.Parameters?.Any Then
    For Each item In _Configuration.Parameters
     If Not String.IsNullOrWhiteSpace(item.ParameterName) Then
      Dim paramValue As String = item.TestValue
      If Not runInTestMode Then paramValue = GetValue(item.ParameterValue)
      If paramList.ContainsKey(item.ParameterName) Then
       paramList(item.ParameterName) = paramValue
      Else
       paramList.Add(item.ParameterName, paramValue)
      End If
     End If
    Next
   End If

   Dim endpointData As String = _Configuration.Url
   Dim paramValuesReplaced As List(Of String) = New List(Of String)
   'Replace values in URL
   If endpointData.Contains("{") AndAlso endpointData.Contains("}") Then
    ' Each {name} that matches a parameter is replaced with its URL-escaped value and recorded.
    ' For example, ".../users/{id}" with id "a b" becomes ".../users/a%20b". Placeholders with no
    ' matching parameter stay as they are.
    Dim regexSearch = New Regex("\{(.+?)\}")
    For Each item In regexSearch.Matches(endpointData)
     Dim paramName = item.ToString.Replace("{", String.Empty).Replace("}", String.Empty)
     If paramList.ContainsKey(paramName) Then
      endpointData = endpointData.Replace($"{{{paramName}}}", Uri.EscapeDataString(If(paramList(paramName), String.Empty)))
      paramValuesReplaced.Add(paramName)
     End If
    Next
   End If


   Dim contentValue = _Configuration.Content
   ' Body placeholders are replaced without any escaping, so values go into the content exactly as
   ' resolved.
   If contentValue.Contains("{") AndAlso contentValue.Contains("}") Then
    Dim regexSearch = New Regex("\{(.+?)\}")
    For Each item In regexSearch.Matches(contentValue)
     Dim paramName = item.ToString.Replace("{", String.Empty).Replace("}", String.Empty)
     If paramList.ContainsKey(paramName) Then
      contentValue = contentValue.Replace($"{{{paramName}}}", paramList(paramName))
      paramValuesReplaced.Add(paramName)
     End If
    Next
   End If

   ' Parameters already used in the URL or body are removed so they are not sent a second time.
   If paramValuesReplaced?.Any Then
    For Each item In paramValuesReplaced
     paramList.Remove(item)
    Next
   End If

   ' Leftover parameters go into the query string for GET, DELETE or any non-form content type,
   ' merged with the URL's existing query. For other methods with form content they replace the
   ' body entirely, for example "a=1&b=2". A name already in the query is overwritten.
   If paramList?.Any Then
    Dim builder As UriBuilder = New UriBuilder(endpointData)
    Dim nextValues As Specialized.NameValueCollection = Nothing
    Dim isGetType As Boolean = _Configuration.Method.Equals("GET", StringComparison.OrdinalIgnoreCase) OrElse _Configuration.Method.Equals("DELETE", StringComparison.OrdinalIgnoreCase)
    Dim isFormUrlEncoded As Boolean = _Configuration.ContentType.Equals(FORM_URLENCODED_CONTENTTYPE, StringComparison.OrdinalIgnoreCase)
    If isGetType OrElse Not isFormUrlEncoded Then
     nextValues = HttpUtility.ParseQueryString(builder.Query)
    Else
     nextValues = HttpUtility.ParseQueryString(String.Empty)
    End If
    For Each key In paramList.Keys
     nextValues(key) = paramList(key)
    Next
    If isGetType OrElse Not isFormUrlEncoded Then builder.Query = nextValues.ToString
    endpointData = builder.ToString()
    If isFormUrlEncoded AndAlso Not isGetType Then contentValue = nextValues.ToString
   End If

   Dim request As HttpRequestMessage = New HttpRequestMessage

   ' Header values follow the same test-value rule and are added without header validation.
   If _Configuration.Headers?.Any Then
    For Each item In _Configuration.Headers
     If Not String.IsNullOrWhiteSpace(item.ParameterName) Then
      Dim paramValue As String = item.TestValue
      If Not runInTestMode Then paramValue = GetValue(item.ParameterValue)
      request.Headers.TryAddWithoutValidation(item.ParameterName, paramValue)
     End If
    Next
   End If

   ' A comma-separated list such as "application/json, text/xml" becomes one Accept entry per
   ' item, but only when no Accept header was configured.
   If Not String.IsNullOrWhiteSpace(_Configuration.AcceptedReturnFormat) AndAlso Not request.Headers.Contains("Accept") Then
    For Each itm In _Configuration.AcceptedReturnFormat.Split(","c)
     request.Headers.Accept.Add(New MediaTypeWithQualityHeaderValue(itm.Trim()))
    Next
   End If


   ' With no content the request carries no body and no content type.
   If Not String.IsNullOrWhiteSpace(contentValue) Then request.Content = New StringContent(contentValue, Encoding.UTF8, _Configuration.ContentType)

   request.Method = New HttpMethod(_Configuration.Method)
   request.RequestUri = New Uri(endpointData)

   WriteTraceInfo(request)


   ' Each authentication type gets its own handler: default credentials for Windows, name and
   ' password for Basic, and a manually supplied client certificate limited to TLS 1.2 for
   ' Certificate. Other types use a plain handler.
   Dim httpHandler As HttpClientHandler = New HttpClientHandler
   If _Configuration.AuthenticationType = ServiceAuthenticationType.WindowsAuthentication Then
    httpHandler = New HttpClientHandler With {.UseDefaultCredentials = True}
   ElseIf _Configuration.AuthenticationType = ServiceAuthenticationType.Basic Then
    Dim credential = New System.Net.NetworkCredential(_Configuration.UserName, _Configuration.UserPWD)
    httpHandler = New HttpClientHandler With {.Credentials = credential}
   ElseIf _Configuration.AuthenticationType = ServiceAuthenticationType.Certificate Then
    httpHandler = New HttpClientHandler With {
     .ClientCertificateOptions = ClientCertificateOption.Manual,
     .SslProtocols = System.Security.Authentication.SslProtocols.Tls12
    }
    httpHandler.ClientCertificates.Add(Certificate.GetCertificate(_Configuration.Certificate))
   End If

   ' The client disposes the handler along with itself at the end of the block.
   Using client As New HttpClient(httpHandler)

    ' Sets the process-wide certificate callback and protocol flags before each send, so the flags
    ' affect all connections in the process.
    InitializeServiceManager()
    ' Blocks on the task, so the call is synchronous.
    Dim response As HttpResponseMessage = client.SendAsync(request).Result

    If response Is Nothing Then Throw New Exception("No response received for service execution")

    Dim responseContent = response.Content?.ReadAsStringAsync.Result
    If responseContent Is Nothing Then responseContent = String.Empty

    ' A non-success status is logged as a warning. It is either thrown, which the outer catch logs
    ' again, or returned as text such as "[404-NotFound] Not Found: body".
    If Not response.IsSuccessStatusCode Then
     Dim errorValue = $"[{CInt(response.StatusCode)}-{response.StatusCode}] {response.ReasonPhrase}: {responseContent} "
     Events.Raise(EventTypes.Warning, "REST", errorValue, EventCodes.RestWarning)
     If _Configuration.ThrowErrorOnException Then Throw New Exception(errorValue)
     Return New ServiceReturn With {
       .HttpStatusCode = response.StatusCode,
       .ReturnFormat = ServiceReturn.ReturnType.Text,
       .ReturnContent = errorValue
      }
    End If

    ' With no accepted format configured, even a successful body is discarded and empty text is
    ' returned.
    If String.IsNullOrWhiteSpace(_Configuration.AcceptedReturnFormat) Then
     Return New ServiceReturn With {
      .HttpStatusCode = response.StatusCode,
      .ReturnFormat = ServiceReturn.ReturnType.Text,
      .ReturnContent = String.Empty
     }
    End If

    WriteTraceInfo(response)

    Return GetReturnValue(response)
   End Using

  Catch ex As Exception

   ' The outer catch rethrows when there is no configuration or ThrowErrorOnException is set.
   ' Otherwise it returns status 500 with the exception text, and ReturnFormat keeps its default
   ' of Text.
   WriteTraceInfo($"Error Executing [{_Configuration.Url}] TESTMODE={runInTestMode}")
   If _Configuration Is Nothing Then
    Events.Raise(EventTypes.Error, $"REST Execution [--]", ex.ToString, EventCodes.RestError)
   Else
    Events.Raise(EventTypes.Error, $"REST Execution [{_Configuration.Identifier}]", $"{_Configuration.Endpoint}{vbCrLf}{ex}", EventCodes.RestError)
   End If
   If _Configuration Is Nothing OrElse _Configuration.ThrowErrorOnException Then Throw ex

   Return New ServiceReturn With {
    .HttpStatusCode = 500,
    .ReturnContent = ex.ToString
   }
  End Try
 End Function

 Private Sub InitializeServiceManager()
  Net.ServicePointManager.ServerCertificateValidationCallback = New System.Net.Security.RemoteCertificateValidationCallback(AddressOf SSLResult)
  ' Order matters: DisableTLS1.0 sets the flags to TLS 1.2 only, then the two Enable settings OR
  ' their protocols onto whatever value is current.
  If Settings.GetSetting(Of Boolean)("Lorvavex.Services.DisableTLS1.0", False) Then Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12 'Prevent insecure protocols from being used.
  If Settings.GetSetting(Of Boolean)("Lorvavex.Services.EnableTLS11", False) Then Net.ServicePointManager.SecurityProtocol = Net.ServicePointManager.SecurityProtocol Or Net.SecurityProtocolType.Tls11
  If Settings.GetSetting(Of Boolean)("Lorvavex.Services.EnableTLS12", False) Then Net.ServicePointManager.SecurityProtocol = Net.ServicePointManager.SecurityProtocol Or Net.SecurityProtocolType.Tls12
 End Sub

 ''' <summary>
 ''' A server certificate is accepted only when there are no policy errors.
 ''' </summary>
 Private Function SSLResult(ByVal sender As Object, ByVal c As System.Security.Cryptography.X509Certificates.X509Certificate, ByVal chain As System.Security.Cryptography.X509Certificates.X509Chain, ByVal sslPolicyErrors As System.Net.Security.SslPolicyErrors) As Boolean
  Return sslPolicyErrors = System.Net.Security.SslPolicyErrors.None
 End Function

 Private Function GetReturnValue(ByVal execResponse As HttpResponseMessage) As ServiceReturn
  ' These placeholder values appear in the error message when reading fails before they are
  ' assigned.
  Dim returnFormat As String = "NONE"
  Dim returnValue As String = "EMPTY"
  Try


   Dim returnParams As Dictionary(Of String, Type) = New Dictionary(Of String, System.Type)
   Dim returnParamFormat As ServiceReturn.ReturnType
   returnFormat = execResponse.Content?.Headers?.ContentType?.ToString
   If returnFormat Is Nothing Then returnFormat = String.Empty
   returnValue = execResponse.Content?.ReadAsStringAsync.Result
   If returnValue Is Nothing Then returnValue = String.Empty
   ' JSON is recognised by "/json" in the content type, for example "application/json;
   ' charset=utf-8".
   If returnFormat.ToLowerInvariant().Contains("/json") Then
    returnParamFormat = ServiceReturn.ReturnType.JSON
    If returnValue.StartsWith("[") Then returnValue = $"{{""item"":{returnValue}}}"
    Dim nextJson As JObject = Nothing
    ' A non-object body is wrapped and parsed again, so "42" becomes {"item":42} with property
    ' "item". When the body is already wrapped, the parse error is rethrown.
    Try
     nextJson = JObject.Parse(returnValue)
    Catch ex As Exception
     If Not returnValue.StartsWith("{""item"":") Then
      returnValue = $"{{""item"":{returnValue}}}"
      nextJson = JObject.Parse(returnValue)
     Else
      Throw
     End If
    End Try


    If nextJson IsNot Nothing Then AddProperties(nextJson, returnParams)

   ElseIf returnFormat.ToLowerInvariant().Contains("/xml") Then
    ' Each XPath from the document becomes a property of type String. A repeated path would make
    ' Add throw, which the catch below wraps.
    returnParamFormat = ServiceReturn.ReturnType.XML
    Dim doc As New System.Xml.XmlDocument()
    doc.XmlResolver = Nothing   ' Disabling the XmlResolver prevents XXE.
    doc.LoadXml(returnValue)
    For Each itm In XMLTools.GetXPath(doc)
     returnParams.Add(itm, GetType(String))
    Next
   Else
    ' Any other content type returns empty text with no properties.
    returnParamFormat = ServiceReturn.ReturnType.Text
    returnValue = String.Empty
   End If


   Return New ServiceReturn With {
    .HttpStatusCode = execResponse.StatusCode,
    .ReturnFormat = returnParamFormat,
    .ReturnContent = returnValue,
     .ReturnProperties = returnParams
   }

  Catch ex As Exception
   Dim message = New System.Text.StringBuilder
   message.AppendLine($"ERROR READING REST RESPONSE [{returnFormat}]")
   message.AppendLine(String.Join("", Enumerable.Repeat("-", 32)))
   message.AppendLine(returnValue)

   ' The error keeps the content type and raw body, with the original exception as its inner
   ' exception.
   Throw New ApplicationException(message.ToString(), ex) 'Throw an exception containing the result value.
  End Try
 End Function

 ''' <summary>
 ''' Flattens a JSON object into dotted paths, e.g. {"user":{"id":5,"tags":["x"]}} yields "user.id"
 ''' as Int64 and "[user.tags]" as String. An array of objects is described by its first object
 ''' only, e.g. "[items].id". An array of primitives gets one entry typed from its first element. An
 ''' empty array adds nothing. A null value is typed String.
 ''' </summary>
 Private Shared Sub AddProperties(ByVal baseObj As JObject, ByRef propList As Dictionary(Of String, Type), Optional prefix As String = Nothing, Optional count As Integer = 1)
  ' Depth starts at 1, so at most ten levels are walked and anything deeper is silently skipped.
  If count > 10 Then Return
  If Not String.IsNullOrWhiteSpace(prefix) Then prefix = $"{prefix}."
  For Each value In baseObj.Properties
   If TypeOf value.Value Is JValue Then
    If CType(value.Value, JValue).Value IsNot Nothing Then
     propList.Add(prefix & value.Name, CType(value.Value, JValue).Value.[GetType]())
    Else
     propList.Add(prefix & value.Name, GetType(String))
    End If
   ElseIf TypeOf value.Value Is JObject Then
    Dim nextPrefix = $"{prefix}{value.Name}"
    AddProperties(CType(value.Value, JObject), propList, nextPrefix, count + 1)
   ElseIf TypeOf value.Value Is JArray Then
    Dim nextPrefix = $"[{prefix}{value.Name}]"
    Dim arrayChild = value.Value.Children(Of JObject).FirstOrDefault
    If arrayChild IsNot Nothing Then
     AddProperties(arrayChild, propList, nextPrefix, count + 1)
    Else
     If value.Value?.Any Then
      Dim x = TryCast(value.Value.ToArray.First, JValue)
      If x IsNot Nothing Then propList.Add($"[{prefix}{value.Name}]", If(x.Value IsNot Nothing, x.Value.[GetType](), GetType(String)))
     End If
    End If
   End If
  Next
 End Sub

 Private Sub WriteTraceInfo(ByVal message As String)
  ' All three trace overloads raise Trace events under the RestError code.
  Events.Raise(EventTypes.Trace, "RESTServices", message, EventCodes.RestError)
 End Sub

 Private Sub WriteTraceInfo(resp As HttpResponseMessage)
  Events.Raise(EventTypes.Trace, "RESTServices", resp.ToString, EventCodes.RestError)
 End Sub

 Private Sub WriteTraceInfo(req As HttpRequestMessage)
  Events.Raise(EventTypes.Trace, "RESTServices", req.ToString, EventCodes.RestError)
 End Sub

 ''' <summary>
 ''' Values containing "%%" or "%#" are resolved by passing the whole string to the context manager.
 ''' Any other value, including null or whitespace, is returned unchanged.
 ''' </summary>
 Private Function GetValue(ByVal paramValue As String) As Object
  If String.IsNullOrWhiteSpace(paramValue) Then
   Return paramValue
  ElseIf paramValue.Contains("%%") OrElse
   paramValue.Contains("%#") Then
   Return Library.ContextManagement.ContextManager.GetContextValue(paramValue)
  Else

   Return paramValue

  End If
 End Function

End Class

<Serializable()>
Public MustInherit Class ServiceConfigurationBase

 Public Property Identifier As String
 Public Property Title As String
 Public Property Description As String
 Public Property Credentials As String
 Public Property Certificate As String
 Public Property Parameters As IEnumerable(Of ServiceParameter)
 Public Property ThrowErrorOnException As Boolean
 Public Property AuthenticationType As ServiceAuthenticationType
 Public Property UseMock As Boolean
 Public Property MockReturn As String
 Private _Endpoint As String
 Public Property Endpoint As String
  Get
   Return _Endpoint
  End Get
  Set(value As String)
   _Endpoint = value
   If Not String.IsNullOrWhiteSpace(Me.Endpoint) Then
    If _Endpoint.StartsWith(Settings.BaseAppUrl, StringComparison.OrdinalIgnoreCase) Then
     _Endpoint = _Endpoint.Substring(Settings.BaseAppUrl.Length - 1)
    End If
    ' Items are separated by semicolons. Each item blocks the endpoint if the endpoint text
    ' contains it, or if the URL host is an IP literal inside that network. Host names are not
    ' resolved, so for them only the text match applies. A blocked endpoint raises an error event
    ' and throws.
    Dim blockedEndpoint As String = Settings.GetSetting(Of String)("Lorvavex.Security.BlockedEndpoints", "10.0.0.0/8;172.16.0.0/12;192.168.0.0/16;169.254.169.254")
    If Not String.IsNullOrWhiteSpace(blockedEndpoint) Then
     Dim endpointUri As Uri = Nothing
     Dim hostAddress As System.Net.IPAddress = Nothing
     If Uri.TryCreate(_Endpoint, UriKind.Absolute, endpointUri) Then System.Net.IPAddress.TryParse(endpointUri.Host.Trim("["c, "]"c), hostAddress)
     For Each item In blockedEndpoint.Split(";"c)
      If Not String.IsNullOrWhiteSpace(item) AndAlso (Me.Endpoint.Contains(item) OrElse InNetwork(hostAddress, item)) Then
       Events.Raise(EventTypes.Error, "Lorvavex Security", $"The endpoint {item} is not allowed for the integration!", EventCodes.RestError)
       Throw New Exception($"Endpoint not allowed [{item}]!!")
      End If
     Next
    End If
   End If
  End Set
 End Property

 ''' <summary>True when the address lies in the network that item names, as "address/prefix length" or as one address.</summary>
 Private Shared Function InNetwork(address As System.Net.IPAddress, item As String) As Boolean
  ' A missing address, an unparsable network or a different address family never matches.
  Dim parts = item.Trim.Split("/"c)
  Dim network As System.Net.IPAddress = Nothing
  If address Is Nothing OrElse Not System.Net.IPAddress.TryParse(parts(0), network) OrElse network.AddressFamily <> address.AddressFamily Then Return False
  Dim addressBytes = address.GetAddressBytes, networkBytes = network.GetAddressBytes
  ' Without "/length" the full width is used, so the item must equal the address exactly.
  Dim prefixLength As Integer = If(parts.Length > 1, CInt(parts(1)), addressBytes.Length * 8)
  For i = 0 To addressBytes.Length - 1
   ' The mask keeps the top bits of each byte that the prefix still covers. For /12, byte 0 gets
   ' mask 255, byte 1 gets 240, and later bytes get 0. So a network "a.16.0.0/12" matches second
   ' bytes 16 through 31.
   Dim mask As Integer = &HFF00 >> Math.Min(8, Math.Max(0, prefixLength - i * 8)) And &HFF
   If (addressBytes(i) And mask) <> (networkBytes(i) And mask) Then Return False
  Next
  Return True
 End Function

 ''' <summary>
 ''' Stores base64 of "user:password" with both parts trimmed. Does nothing unless both are
 ''' non-null.
 ''' </summary>
 Public Sub SetCredentials(username As String, userPWD As String)
  If Not username Is Nothing AndAlso Not userPWD Is Nothing Then
   Me.Credentials = Convert.ToBase64String(System.Text.Encoding.GetEncoding("UTF-8").GetBytes(String.Format("{0}:{1}", username.Trim, userPWD.Trim)))
  End If
 End Sub

 <JsonIgnore()>
 Public ReadOnly Property UserName As String
  Get
   If String.IsNullOrWhiteSpace(Me.Credentials) Then Return Nothing
   ' The user name is the text before the first colon. Only Credentials is serialized to JSON, not
   ' this derived value.
   Return Encoding.UTF8.GetString(Convert.FromBase64String(Me.Credentials)).Split(":"c)(0)
  End Get
 End Property

 <JsonIgnore()>
 Public ReadOnly Property UserPWD As String
  Get
   If String.IsNullOrWhiteSpace(Me.Credentials) Then Return Nothing
   ' Splitting into at most two parts lets the password contain colons, e.g. "svc:a:b" gives
   ' "a:b".
   Return Encoding.UTF8.GetString(Convert.FromBase64String(Me.Credentials)).Split({":"c}, 2)(1)
  End Get
 End Property

 Protected Sub New()
 End Sub


 <JsonIgnore()>
 Public ReadOnly Property Url As String
  Get
   ' A relative endpoint is joined to the base URL without doubling the slash, e.g. "/api/x"
   ' becomes the base URL followed by "api/x".
   If Not String.IsNullOrWhiteSpace(_Endpoint) AndAlso _Endpoint.StartsWith("/") Then
    Return Settings.BaseAppUrl & Me._Endpoint.Substring(1)
   Else
    Return _Endpoint
   End If
  End Get
 End Property

End Class

<Serializable()>
Public Class ServiceParameter
 Public Property ParameterName As String
 Public Property ParameterValue As String
 Public Property ParameterType As Type = GetType(String)
 Public Property TestValue As String
 Public Property IsRequired As Boolean
 Public Overrides Function Equals(obj As Object) As Boolean
  Dim nextParam As ServiceParameter = TryCast(obj, ServiceParameter)
  If nextParam IsNot Nothing Then
   Return String.Equals(If(nextParam.ParameterName, String.Empty), If(Me.ParameterName, String.Empty), StringComparison.OrdinalIgnoreCase)
  End If
  Return False
 End Function

 Public Overrides Function GetHashCode() As Integer
  Return StringComparer.OrdinalIgnoreCase.GetHashCode(If(Me.ParameterName, String.Empty))
 End Function

End Class

<Serializable()>
Public Class ServiceReturn
 Public Enum ReturnType
  Text
  XML
  JSON
  [Object]
 End Enum
 Public Property HttpStatusCode As Integer
 Public Property ReturnFormat As ReturnType
 Public Property ReturnContent As Object
 Public Property ReturnProperties As Dictionary(Of String, Type)

 Public ReadOnly Property IsSuccessStatusCode As Boolean
  Get
   ' Only statuses 200 through 299 count as success.
   Return HttpStatusCode >= 200 AndAlso HttpStatusCode <= 299
  End Get
 End Property
End Class
End Namespace
