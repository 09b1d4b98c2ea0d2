Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text.RegularExpressions
Imports DrataVia.Library
Imports DrataVia.Monitoring
Imports DrataVia.Objects
Imports DrataVia.WFWorkflow.Objects
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Converters
Imports Newtonsoft.Json.Linq

''' <summary>
''' A call of a REST data source (RestApi): the form's data source (FormsControl) and the
''' designer's test (ConfigDataSources) both run it. The answer becomes XML whose root is
''' the sanitized alias; a JSON answer's further arrays are kept in anexoArrays.
''' </summary>
Public Class RestApiClient

    Private Const FORM_URLENCODED_CONTENTTYPE As String = "application/x-www-form-urlencoded"

    Public anexoArrays As Dictionary(Of String, RestApiAdditionalAttachements)

    Private Sub SanitizeAnexoArrays(arrays As Dictionary(Of String, JToken), rootName As String, Optional renew As Boolean = False)
        ' With renew, earlier attachments are discarded; otherwise new ones join the existing
        ' dictionary.
        If renew Then
            anexoArrays = Nothing
        End If
        ' At least two arrays are needed. The last one is removed from the caller's own
        ' dictionary and never becomes an attachment.
        If Not IsNothing(arrays) AndAlso arrays.Any() AndAlso arrays.Count >= 2 Then
            Dim lastitem = arrays.LastOrDefault()
            arrays.Remove(lastitem.Key)
            For Each arrayItem In arrays
                Dim aFormat As String = String.Empty
                ' Each token's text must read as a JSON property such as "item": [...].
                ' Wrapping it as {'result':{...}} gives a single root, so it becomes
                ' <result><item>...</item></result>.
                Dim aux = JsonConvert.DeserializeXmlNode("{'result':{" & arrayItem.Value.ToString & "}}").OuterXml
                Dim elementRepresentanteAnexo As String

                ' Splitting that XML on "<" gives "", "result>", "item>", and so on. Index 2
                ' without its last character is the key "item".
                Dim arrTags As String() = aux.Split("<"c)
                aFormat = SetRootName(aux, rootName)
                ' Four or fewer pieces means there is no usable child tag, so a new GUID keys
                ' the entry instead.
                If Not IsNothing(arrTags) AndAlso arrTags.Length > 3 Then
                    elementRepresentanteAnexo = arrTags(2).Substring(0, arrTags(2).Length - 1)
                Else
                    elementRepresentanteAnexo = Guid.NewGuid.ToString
                End If

                If IsNothing(anexoArrays) Then anexoArrays = New Dictionary(Of String, RestApiAdditionalAttachements)()
                Try
                    anexoArrays.Add(elementRepresentanteAnexo, New RestApiAdditionalAttachements(elementRepresentanteAnexo, aFormat, String.Empty))
                Catch ex As Exception
                    ' A duplicate key makes Add throw. The whole dictionary is then dropped,
                    ' not only that entry, and the remaining arrays are skipped.
                    anexoArrays = Nothing
                    Exit Sub
                End Try
            Next
        End If
    End Sub
    Private Function SetRootName(aux As String, rootname As String) As String
        Dim s As String = String.Empty
        ' Blank input returns an empty string without parsing.
        If Not String.IsNullOrWhiteSpace(aux) Then
            ' XML names cannot start with a digit or most symbols, so such tags get a leading
            ' underscore: <1abc> and </1abc> become <_1abc> and </_1abc>.
            aux = Regex.Replace(aux, "(?i)(</?)([^a-z_/ ?]+)", "$1_$2")
            Dim arrLetra As XElement = XmlUtils.RemoveAllXmlNamespaces(XElement.Parse(aux))
            arrLetra.Name = rootname
            s = arrLetra.ToString()
        End If
        Return s
    End Function
    Public Shared Function SanitizeElementName(name As String) As String
        ' Each run of characters other than ASCII letters and digits becomes one underscore,
        ' so "Dados Cliente-1" becomes "Dados_Cliente_1". Nothing gives an empty string.
        Return Regex.Replace(DrataVia.Library.Text.RemoveAccents(If(name, String.Empty)), "(?is)[^a-z0-9]+", "_")
    End Function
    Public Function Execute(config As RestApi, itemParams As Execucao.ItemParametro) As RestApiResponse
        Execute = Nothing
        If config IsNot Nothing Then
            Dim client As HttpClient = New HttpClient()
            If Not String.IsNullOrWhiteSpace(config.Authentication) Then
                'Windows authentication
                Dim handler As HttpClientHandler
                If config.Authentication.StartsWith("WIN|") Then
                    handler = New HttpClientHandler() With {.UseDefaultCredentials = True}
                ElseIf config.Authentication.StartsWith("CER|") Then
                    ' Certificate mode sends the certificate named by config.Certificate and
                    ' allows only TLS 1.2.
                    handler = New HttpClientHandler With {.ClientCertificateOptions = ClientCertificateOption.Manual, .SslProtocols = System.Security.Authentication.SslProtocols.Tls12}
                    handler.ClientCertificates.Add(Certificate.GetCertificate(config.Certificate))
                Else
                    'Basic and NTLM authentication
                    Dim authInfo() As String = config.Authentication.Split("|"c)
                    ' Modes other than WIN and CER need at least three pipe-separated parts,
                    ' mode|user|password, or this index lookup throws.
                    Dim credential As New NetworkCredential(authInfo(1), authInfo(2))
                    handler = New HttpClientHandler() With {.Credentials = credential}
                End If
                client = New HttpClient(handler)
            End If
            Dim request As New HttpRequestMessage()
            Dim response As HttpResponseMessage = Nothing
            Try
                Dim url As String = ReadValue(config.Url, itemParams)
                Dim providedParameters As New Dictionary(Of String, String)()
                For Each param In config.Parameters
                    If Not String.IsNullOrWhiteSpace(param.Key) Then
                        ' A repeated key keeps the last parameter's value, and blank keys are
                        ' skipped.
                        If providedParameters.ContainsKey(param.Key) Then
                            providedParameters(param.Key) = ReadValue(param, itemParams)
                        Else
                            providedParameters.Add(param.Key, ReadValue(param, itemParams))
                        End If
                    End If
                Next
                ' Placeholders like {id} are filled from the parameters, and those parameters
                ' are consumed so they are not sent again. With id=5, items/{id} becomes
                ' items/5. Placeholders with no matching parameter stay as literal text.
                If url.Contains("{") AndAlso url.Contains("}") Then
                    Dim parameters As Regex = New Regex("\{(.+?)\}")
                    For Each item As Object In parameters.Matches(url)
                        Dim paramName As String = item.ToString().Replace("{", String.Empty).Replace("}", String.Empty)
                        If providedParameters.ContainsKey(paramName) Then
                            url = url.Replace($"{{{paramName}}}", providedParameters(paramName))
                            providedParameters.Remove(paramName)
                        End If
                    Next
                End If

                Dim builder As New UriBuilder(url)
                Dim requestContent As String = String.Empty
                Dim queryItems As System.Collections.Specialized.NameValueCollection = Nothing
                ' GET, DELETE and non-form bodies keep the query string already in the URL and
                ' add the leftover parameters to it. Form posts start from an empty set
                ' because the parameters travel in the body.
                If config.Method.Equals("GET", System.StringComparison.OrdinalIgnoreCase) OrElse config.Method.Equals("DELETE", System.StringComparison.OrdinalIgnoreCase) OrElse Not config.ContentType.Equals(FORM_URLENCODED_CONTENTTYPE, System.StringComparison.OrdinalIgnoreCase) Then
                    queryItems = HttpUtility.ParseQueryString(builder.Query)
                Else
                    queryItems = HttpUtility.ParseQueryString(String.Empty)
                End If
                For Each key In providedParameters.Keys
                    ' The indexer overwrites a query key of the same name taken from the URL.
                    queryItems(key) = providedParameters(key)
                Next
                If config.Method.Equals("GET", System.StringComparison.OrdinalIgnoreCase) OrElse config.Method.Equals("DELETE", System.StringComparison.OrdinalIgnoreCase) OrElse Not config.ContentType.Equals(FORM_URLENCODED_CONTENTTYPE, System.StringComparison.OrdinalIgnoreCase) Then
                    builder.Query = queryItems.ToString()
                End If
                url = builder.ToString()

                If config.Headers.Any() Then
                    For Each param In config.Headers
                        If Not String.IsNullOrWhiteSpace(param.Key) Then
                            ' Content headers such as Content-Type cannot be request headers;
                            ' TryAddWithoutValidation then returns False and the header is
                            ' dropped.
                            request.Headers.TryAddWithoutValidation(param.Key, ReadValue(param, itemParams))
                        End If
                    Next
                End If
                If Not String.IsNullOrWhiteSpace(config.Accept) AndAlso Not request.Headers.Contains("Accept") Then
                    Dim accepts As String() = config.Accept.Split(","c)
                    For Each accept In accepts
                        request.Headers.Accept.Add(New MediaTypeWithQualityHeaderValue(accept.Trim()))
                    Next
                End If
                If Not config.Method.Equals("GET", System.StringComparison.OrdinalIgnoreCase) AndAlso Not config.Method.Equals("DELETE", System.StringComparison.OrdinalIgnoreCase) AndAlso Not String.IsNullOrWhiteSpace(config.ContentType) Then
                    If Not config.ContentType.Equals(FORM_URLENCODED_CONTENTTYPE, System.StringComparison.OrdinalIgnoreCase) Then
                        requestContent = ReadValue(config.Content, itemParams)
                    Else
                        ' Form posts send every leftover parameter as name=value pairs in the
                        ' body, and the URL query stays as written.
                        requestContent = queryItems.ToString()
                    End If
                    ' The URL query was fixed above, so for non-form bodies a parameter
                    ' consumed here also stays in the query string.
                    If requestContent.Contains("{") AndAlso requestContent.Contains("}") Then
                        Dim parameters As Regex = New Regex("\{(.+?)\}")
                        For Each item As Object In parameters.Matches(requestContent)
                            Dim paramName As String = item.ToString().Replace("{", String.Empty).Replace("}", String.Empty)
                            If providedParameters.ContainsKey(paramName) Then
                                requestContent = requestContent.Replace($"{{{paramName}}}", providedParameters(paramName))
                                providedParameters.Remove(paramName)
                            End If
                        Next
                    End If

                    ' An empty body attaches no content, so no Content-Type header is sent
                    ' either.
                    If Not String.IsNullOrWhiteSpace(requestContent) Then
                        request.Content = New StringContent(requestContent, System.Text.Encoding.UTF8, config.ContentType)
                    End If
                End If
                Dim responseContent As String = String.Empty
                request.Method = New HttpMethod(config.Method)
                request.RequestUri = New Uri(url)
                ' This blocks until the response arrives. A transport failure surfaces as an
                ' exception and is rewrapped below with the request and response text.
                response = client.SendAsync(request).Result
                Dim attachName As String = String.Empty
                ' The body is read only when a result type is configured. A success is parsed
                ' into fields under the sanitized alias, and a failure keeps the raw body.
                If Not String.IsNullOrWhiteSpace(config.Accept) Then
                    responseContent = If(response.Content?.ReadAsStringAsync().Result, String.Empty)
                    Dim responseType As String = response.Content?.Headers?.ContentType?.ToString
                    If Not String.IsNullOrWhiteSpace(responseContent) AndAlso Not String.IsNullOrWhiteSpace(responseType) Then
                        If response.IsSuccessStatusCode Then
                            attachName = ParseApiResult(responseContent, responseType, SanitizeElementName(config.AttachmentAlias))
                        Else
                            attachName = If(responseContent, String.Empty)
                        End If
                    End If
                ElseIf config.AttachErrorResponse AndAlso Not response.IsSuccessStatusCode Then
                    ' Without a result type, the raw body is kept only for failed responses
                    ' when AttachErrorResponse is set.
                    responseContent = If(response.Content?.ReadAsStringAsync().Result, String.Empty)
                    Dim responseType As String = response.Content?.Headers?.ContentType?.ToString
                    If Not String.IsNullOrWhiteSpace(responseContent) AndAlso Not String.IsNullOrWhiteSpace(responseType) Then
                        attachName = If(responseContent, String.Empty)
                    End If
                End If
                ' Non-success status codes still return a response; only exceptions leave
                ' through the catch.
                Execute = New RestApiResponse(CInt(response.StatusCode), attachName)
                If response?.IsSuccessStatusCode = False Then
                    responseContent = If(response.Content?.ReadAsStringAsync().Result, String.Empty)
                    Dim errmsg = $"[{CInt(response.StatusCode)}-{response.StatusCode}] {response.ReasonPhrase}: {responseContent} "
                    DrataVia.Monitoring.Events.Raise(EventTypes.Warning, "REST", errmsg, EventCodes.Rest_GenericError, Nothing)
                End If
            Catch ex As Exception
                Throw New ApplicationException($"REST Api request error:{vbCrLf}### REQUEST ###{vbCrLf}{request?.ToString()}{vbCrLf}### RESPONSE ###{vbCrLf}{If(response?.ToString(), String.Empty)}", ex)
            End Try
        End If
    End Function

    Private Function ReadValue(item As RestApi.ParamInfo, context As Execucao.ItemParametro) As String
        ' Without a context the test value is used. With one, the configured value is resolved
        ' against it.
        Return ReadValue(If(context Is Nothing, item.TestValue, item.Value), context)
    End Function

    Private Function ReadValue(value As String, context As Execucao.ItemParametro) As String
        Return DrataVia.WFWorkflow.Services.Tools.TrataCamposDinamicos(value, context)
    End Function

    ''' <summary>
    ''' The response body as XML whose root is rootName: a JSON body is converted (each array
    ''' wrapped in one element of "item" children, and the arrays found besides the last kept as
    ''' extra attachments by SanitizeAnexoArrays); any other body is taken as XML.
    ''' </summary>
    Public Function ParseApiResult(content As String, contentType As String, rootName As String) As String
        If contentType.IndexOf("json", StringComparison.OrdinalIgnoreCase) < 0 Then
            SanitizeAnexoArrays(Nothing, rootName, True)
            Return SetRootName(content, rootName)
        End If

        Dim converter As New SingleArrayNodeXmlConverter() With {.DeserializeRootElementName = "result"}
        ' The converter reads an object, so a body that is an array is put under "item".
        Dim json As String = If(content.TrimStart().StartsWith("["), "{""item"":" & content & "}", content)
        Dim doc As System.Xml.XmlDocument = JsonConvert.DeserializeObject(Of System.Xml.XmlDocument)(json, converter)
        SanitizeAnexoArrays(converter._arrays, rootName, True)
        Return SetRootName(doc.OuterXml, rootName)
    End Function

    ''' <summary>
    ''' Wraps every JSON array in an object with a single "item" key before the base
    ''' XmlNodeConverter runs, so array contents end up under an item element.
    ''' </summary>
    Private Class SingleArrayNodeXmlConverter
        Inherits Newtonsoft.Json.Converters.XmlNodeConverter

        Friend _arrays As New Dictionary(Of String, JToken)

        Public Overrides Function ReadJson(reader As JsonReader, objectType As Type, existingValue As Object, serializer As Newtonsoft.Json.JsonSerializer) As Object
            Dim obj As JObject = JObject.Load(reader)
            InjectArrayElements(obj)
            Dim newReader As JsonReader = obj.CreateReader()
            ' Moves the new reader onto the root token, where the base converter expects to
            ' start.
            newReader.Read()
            Return MyBase.ReadJson(newReader, objectType, existingValue, serializer)
        End Function

        Private Sub InjectArrayElements(ByVal token As JToken)
            ' Children are handled before the token itself, so inner arrays are wrapped before
            ' the arrays that contain them.
            For Each child As JToken In token
                InjectArrayElements(child)
            Next child

            If token.Type = JTokenType.Array Then
                Dim item As New JObject() From {
        {"item", token}
    }

                token.Replace(item)
                ' Each wrapper's parent is recorded under a fresh GUID, so keys never collide.
                _arrays.Add(Guid.NewGuid().ToString(), item.Parent)
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Classe criada para tratar a resposta do WebAPI criado estaticamente no formulário
    ''' </summary>
    Public Structure RestApiResponse
        Private _Result As String
        Private _HttpStatusCode As Integer
        Public ReadOnly Property Result As String
            Get
                Return _Result
            End Get
        End Property
        Public ReadOnly Property HttpStatusCode As Integer
            Get
                Return _HttpStatusCode
            End Get
        End Property
        Public ReadOnly Property IsSuccessStatusCode As Boolean
            Get
                ' Any status from 200 to 299 inclusive counts as success.
                Return (Me.HttpStatusCode >= 200) AndAlso (Me.HttpStatusCode <= 299)
            End Get
        End Property

        Public Sub New(ByVal status As Integer, result As String)
            _HttpStatusCode = status
            _Result = result
        End Sub
    End Structure

End Class
