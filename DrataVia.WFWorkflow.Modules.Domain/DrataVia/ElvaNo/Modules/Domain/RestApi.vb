' Configures and runs a workflow activity's REST call and turns the response into stored
' attachments. ReadConfig and SaveConfig move the step's JSON settings between the activity and
' its diagram node, declaring the expected attachment records and outputs. Execute resolves the
' templated URL, parameters, headers and body, sends the request and returns the status and text.
' SanitizeAnexoArrays fills the shared anexoArrays dictionary from recorded JSON arrays.
' SetAttachmentConfiguration, SaveConfig and both attachment writers add one "_key"-suffixed
' attachment per entry, so they must run after the Execute they describe. ParseXMLConfig and
' GetConfigNode flatten an XML result into typed field descriptors.
Imports DrataVia.WFWorkflow.Modules.Domain
Imports DrataVia.ElvaNo.Objects
Imports DrataVia.ElvaNo.Objects.Constantes
Imports DrataVia.ElvaNo.Objects.Execucao
Imports DrataVia.ElvaNo.Modules.Objects
Imports DrataVia.ElvaNo.Services
Imports DrataVia.AccessManagement.AdvancedManagement.UserInfoManager
Imports DrataVia.Library
Imports DrataVia.Monitoring

Imports Newtonsoft.Json
Imports Newtonsoft.Json.Converters
Imports Newtonsoft.Json.Linq
Imports System.Net.Http
Imports System.Text
Imports System.Web
Imports System.Xml.Linq
Imports System.Text.RegularExpressions

Namespace Global.DrataVia.ElvaNo.Modules.Domain
Public Module RestApi

#Region " Constantes "

    ''' <summary>
    ''' Key under which the serialized REST settings are written by SaveConfig and read back by
    ''' ReadConfig.
    ''' </summary>
    Private Const RESTCONFIG As String = "restconfig"
    ''' <summary>
    ''' For this content type, parameters become the request body instead of query fields; Execute
    ''' compares it case-insensitively.
    ''' </summary>
    Private Const FORM_URLENCODED_CONTENTTYPE As String = "application/x-www-form-urlencoded"
    Private Const CONTENTTYPE As String = "Content-Type"
    ''' <summary>
    ''' Module Identifier
    ''' </summary>
    Friend Const ModuleGuid As String = "A89369F6-55F7-4854-B216-79F394BAB6EE"
#End Region

#Region "Classes"
    ''' <summary>
    ''' Json.NET XML converter that first wraps every JSON array as the value of an "item" property.
    ''' An array property then becomes one element holding repeated item children. The converter
    ''' also records each wrapped array's holder in _arrays.
    ''' </summary>
    Private Class SingleArrayNodeXmlConverter
        Inherits XmlNodeConverter

        ''' <summary>
        ''' Keys are fresh GUIDs, so they only keep entries distinct and carry no meaning. For an
        ''' array that was a property value, the stored token is that property, e.g. "pedidos":
        ''' {"item": [...]}.
        ''' </summary>
        Friend _arrays As Dictionary(Of String, JToken) = New Dictionary(Of String, JToken)()

        ''' <summary>
        ''' Loads the whole object, rewrites its arrays in place, then hands the base converter a
        ''' new reader over the rewritten tree.
        ''' </summary>
        Public Overrides Function ReadJson(reader As JsonReader, objectType As Type, existingValue As Object, serializer As JsonSerializer) As Object
            Dim jo = JObject.Load(reader)

            Me.InjectArrayElements(jo)

            ' JsonReader closes when the DeserializeXmlNode method execution has finished
            Dim jsonReader = jo.CreateReader()
            ' A new token reader starts before the first token; this Read moves it onto the root
            ' StartObject, where the base ReadJson begins.
            jsonReader.Read()

            Return MyBase.ReadJson(jsonReader, objectType, existingValue, serializer)
        End Function

        ''' <summary>
        ''' Children are visited before the token itself, so nested arrays are wrapped and recorded
        ''' before the arrays that contain them.
        ''' </summary>
        Private Sub InjectArrayElements(token As JToken)
            For Each child In token
                Me.InjectArrayElements(child)
            Next

            ' Only arrays are rewritten; objects and plain values pass through once their children
            ' have been visited.
            If token.Type <> JTokenType.Array Then
                Return
            End If

            ' Example: "tags": ["a","b"] becomes "tags": {"item": ["a","b"]}, which XML conversion
            ' turns into <tags><item>a</item><item>b</item></tags> instead of two sibling <tags>
            ' elements.
            Dim childArray = New JObject()
            childArray.Add("item", token)

            token.Replace(childArray)

            Dim key = Guid.NewGuid().ToString()
            ' After Replace, childArray.Parent is whatever now holds the wrapper (the property,
            ' for an array that was a property value), and that token is what gets recorded.
            Me._arrays.Add(key, childArray.Parent)
        End Sub
    End Class

    ''' <summary>
    ''' Turns recorded arrays into anexoArrays entries, each holding its array as XML under
    ''' rootName. With renew the previous entries are dropped first; otherwise new keys join
    ''' whatever is already stored.
    ''' </summary>
    Private Sub SanitizeAnexoArrays(arrays As Dictionary(Of String, JToken), rootName As String, Optional renew As Boolean = False)
        Dim result As Dictionary(Of String, JToken)

        If renew Then
            anexoArrays = Nothing
        End If

        If Not IsNothing(arrays) Then
            ' Nothing is added unless at least two arrays were recorded, because one is removed
            ' below; e.g. three recorded arrays yield two extra attachments.
            If arrays.Any AndAlso arrays.Count >= 2 Then
                Dim firstKey As KeyValuePair(Of String, JToken)

                ' result is the same dictionary object, so the removal also changes the caller's
                ' dictionary.
                result = arrays
                ' Despite its name, firstKey holds the entry enumerated last.
                firstKey = arrays.LastOrDefault()
                result.Remove(firstKey.Key)

                For Each arr In arrays
                    Dim name = String.Empty
                    ' The recorded token is property text such as "pedidos": {...}. Wrapping it in
                    ' {'result':{...}} makes a complete JSON object that converts to
                    ' <result><pedidos>...</pedidos></result>.
                    Dim serialize = JsonConvert.DeserializeXmlNode("{'result':{" & arr.Value.ToString() & "}}").OuterXml
                    ' Splitting that XML on "<" gives "", "result>", "pedidos>", ...; the third
                    ' piece minus its last character is the array's element name, e.g. "pedidos".
                    ' Shorter splits fall back to a random GUID key.
                    Dim aux = serialize.Split("<")
                    Dim arrayKey As String
                    name = SetRootName(serialize, rootName)
                    If Not IsNothing(aux) AndAlso aux.Length > 3 Then
                        arrayKey = aux(2).Substring(0, aux(2).Length - 1)
                    Else
                        arrayKey = Guid.NewGuid.ToString
                    End If
                    If IsNothing(anexoArrays) Then anexoArrays = New Dictionary(Of String, RestApiAdditionalAttachements)
                    ' Add throws on a duplicate key, e.g. two arrays under the same property name.
                    ' The catch then discards every entry, so this response produces no extra
                    ' attachments at all.
                    Try

                        anexoArrays.Add(arrayKey, New RestApiAdditionalAttachements(arrayKey, name, String.Empty))
                    Catch ex As Exception
                        anexoArrays = Nothing
                        Return
                    End Try

                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the XML with namespaces removed and its root element renamed to rootname, or an
    ''' empty string for blank input.
    ''' </summary>
    Private Function SetRootName(aux As String, rootname As String) As String
        Dim result = String.Empty
        If Not String.IsNullOrWhiteSpace(aux) Then
            ' Inserts an underscore before element names that start with anything other than a
            ' letter, underscore, slash, space or question mark, e.g. <1a> becomes <_1a>, so
            ' XElement.Parse accepts them.
            aux = Regex.Replace(aux, "(?i)(</?)([^a-z_/ ?]+)", "$1_$2")

            Dim xml = XmlUtils.RemoveAllXmlNamespaces(XElement.Parse(aux))
            xml.Name = rootname
            result = xml.ToString()
        End If
        Return result
    End Function

#End Region

#Region "Api Execution Result"

    ''' <summary>
    ''' Representarção dos dados de resposta de uma requisição
    ''' </summary>
    Friend Structure RestApiResponse

        ''' <summary>
        ''' Repositório do Resultado de uma requisição
        ''' </summary>
        Private _Result As String

        ''' <summary>
        ''' Repositório do retorno do endpoint do serviço
        ''' </summary>
        Private _HttpStatusCode As Integer

        Public ReadOnly Property Result As String
            Get
                Return _Result
            End Get
        End Property

        ''' <summary>
        ''' Retorna o código HTTPStatus da chamada REST
        ''' </summary>
        Public ReadOnly Property HttpStatusCode As Integer
            Get
                Return _HttpStatusCode
            End Get
        End Property

        ''' <summary>
        ''' Retorna se a execução retornou status de sucesso
        ''' </summary>
        Public ReadOnly Property IsSuccessStatusCode As Boolean
            Get
                ' Any 2xx code counts as success. The default value that Execute returns for a
                ' Nothing config has status 0 and therefore reports failure.
                Return HttpStatusCode >= 200 AndAlso HttpStatusCode <= 299
            End Get
        End Property

        Public Sub New(status As Integer, result As String)
            _HttpStatusCode = status
            _Result = result
        End Sub
    End Structure

    ''' <summary>
    ''' One extra attachment derived from a JSON array. Key becomes the alias suffix and XML is the
    ''' array content under the attachment root. Format starts empty, is filled by
    ''' SetAttachmentConfiguration and is read by SaveConfig.
    ''' </summary>
    Private Class RestApiAdditionalAttachements
        Private _Key As String
        Private _XML As String
        Private _format As String
        Public Sub New(key As String, xml As String, format As String)
            _Key = key
            _XML = xml
            Me.Format = format
        End Sub
        Public ReadOnly Property Key As String
            Get
                Return _Key
            End Get
        End Property

        Public ReadOnly Property XML As String
            Get
                Return _XML
            End Get
        End Property

        Public Property Format As String
            Get
                Return _format
            End Get
            Set(value As String)
                _format = value
            End Set
        End Property

        Public Sub SetFormatValue(format As String)
            Me.Format = format
        End Sub
    End Class

    ''' <summary>
    ''' Module-level state shared by every caller, emptied at the start of each Execute.
    ''' SaveConfig, both attachment writers and SetAttachmentConfiguration all read whatever set
    ''' was stored last.
    ''' </summary>
    Private anexoArrays As New Dictionary(Of String, RestApiAdditionalAttachements)

#End Region

#Region "Configuration"
    ''' <summary>
    ''' Retorna um objeto com as configurações de um módulo RestApi definido por sua atividadeId
    ''' </summary>
    ''' <param name="atividadeId">Identificador da entidade Atividade correspondente a 
    ''' ao modulo configurado</param>
    ''' <returns>Objeto de configuração buscado</returns>
    Friend Function ReadConfig(atividadeId As Integer) As DrataVia.ElvaNo.Modules.Objects.RestApi
        Dim result As DrataVia.ElvaNo.Modules.Objects.RestApi = Nothing

        ' Returns Nothing when no activity has this id, so callers must check before use.
        Dim atividade = Processo.Configuration.Atividade.GetInfo(atividadeId)

        If Not IsNothing(atividade) Then
            Dim configText = atividade.LeConfiguracao(Of String)(RESTCONFIG, String.Empty)

            If Not String.IsNullOrWhiteSpace(configText) Then
                result = JsonConvert.DeserializeObject(Of DrataVia.ElvaNo.Modules.Objects.RestApi)(configText)

                Dim node = Processo.Configuration.Node.GetInfo(atividade.PartId)
                ' The hash is recomputed from the stored text only when the node belongs to this
                ' activity and is still marked configured. A later SaveConfig of unchanged
                ' settings then finds a matching hash and keeps the node configured.
                If Not IsNothing(node) AndAlso atividade.Id = node.ActivityId AndAlso node.IsConfigured Then
                    result.TestedHash = _ModulesHelper.ComputeHash(configText)
                End If

                ' Alias and format are not taken from the stored JSON, because SaveConfig clears
                ' the format before storing. They come from the activity's attachment records
                ' instead.
                result.DesiredAttachmentAlias = String.Empty
                result.AttachmentFormat = String.Empty

                If Not IsNothing(atividade.Anexos) AndAlso atividade.Anexos.Count > 0 Then
                    ' Error attachments are recognised by the "error_" alias prefix and skipped;
                    ' the first remaining attachment supplies alias and format.
                    Dim anexo = atividade.Anexos.Where(Function(a) Not a.AliasAnexo.StartsWith("error_")).FirstOrDefault

                    If Not IsNothing(anexo) Then
                        result.DesiredAttachmentAlias = anexo.AliasAnexo
                        result.AttachmentFormat = If(anexo.FormatoAnexo, String.Empty)
                    End If
                End If
            Else
                ' Without stored settings a default configuration is returned, still carrying the
                ' activity Id and Name set below.
                result = New DrataVia.ElvaNo.Modules.Objects.RestApi
            End If

            result.Id = atividadeId
            result.Name = atividade.Nome
        End If

        Return result
    End Function

    ''' <summary>
    ''' Persiste um objeto de configuração
    ''' </summary>
    ''' <param name="obj">Objeto de configuração a ser persistido</param>
    Friend Sub SaveConfig(obj As DrataVia.ElvaNo.Modules.Objects.RestApi)
        ' Does nothing when obj is Nothing, its Id is not positive, or no activity matches.
        If Not IsNothing(obj) AndAlso obj.Id > 0 Then
            Dim atividade = Processo.Configuration.Atividade.GetInfo(obj.Id)

            If Not IsNothing(atividade) Then

                atividade.Nome = If(String.IsNullOrWhiteSpace(obj.Name), "REST", obj.Name)
                Dim attsToSalve As List(Of AtividadeAnexo) = Nothing
                ' Result attachments are declared only when a response is expected (Accept set)
                ' and a format was derived. There is one record for the main result plus one per
                ' anexoArrays entry, e.g. alias "resp" and key "pedidos" give "resp_pedidos".
                If Not String.IsNullOrWhiteSpace(obj.Accept) AndAlso Not String.IsNullOrWhiteSpace(obj.AttachmentFormat) Then
                    attsToSalve = New List(Of AtividadeAnexo) From {
                    New AtividadeAnexo With {.Atividade = atividade,
                                             .Nome = atividade.Nome,
                                             .AliasAnexo = obj.DesiredAttachmentAlias,
                                         .FormatoAnexo = obj.AttachmentFormat,
                                         .TipoAnexo = Constantes.TipoAnexo.Modulo}
                    }
                    If Not IsNothing(anexoArrays) AndAlso anexoArrays.Any Then
                        For Each key In anexoArrays
                            Dim anexoArray As AtividadeAnexo
                            anexoArray = New AtividadeAnexo With {.Atividade = atividade,
                                                                  .Nome = atividade.Nome + "_" + key.Key,
                                                                  .AliasAnexo = obj.DesiredAttachmentAlias + "_" + key.Key,
                                                                  .FormatoAnexo = anexoArrays.Item(key.Key).Format,
                                                                  .TipoAnexo = Constantes.TipoAnexo.Modulo}
                            attsToSalve.Add(anexoArray)
                        Next
                    End If
                    ' Cleared after being copied onto the attachment records, so the stored JSON
                    ' never carries the format; ReadConfig rebuilds it from those records.
                    obj.AttachmentFormat = String.Empty
                End If

                If obj.AttachErrorResponse Then
                    Dim errAlias As String

                    ' Without result attachments the error alias is derived from the activity id.
                    ' SaveErrorAttachment falls back the same way at run time when no alias is
                    ' set.
                    If attsToSalve Is Nothing Then
                        errAlias = _ModulesHelper.GenerateErrorAttachmentAlias(atividade.Id.ToString())
                    Else
                        errAlias = _ModulesHelper.GenerateErrorAttachmentAlias(obj.DesiredAttachmentAlias)
                    End If
                    Dim anexoErro As New AtividadeAnexo With {.Atividade = atividade,
                                                           .Nome = atividade.Nome & " - " & MngGlossary.GetText("_error"),
                                                           .AliasAnexo = errAlias,
                                                           .FormatoAnexo = _ModulesHelper.GenerateErrorAttachmentFormat(errAlias),
                                                           .TipoAnexo = Constantes.TipoAnexo.Modulo}

                    If attsToSalve Is Nothing Then
                        attsToSalve = New List(Of AtividadeAnexo) From {anexoErro}
                    Else
                        attsToSalve.Add(anexoErro)
                    End If
                    ' Adds one error record per array, aliased as the error alias plus "_key",
                    ' even when no result attachments were declared.
                    If Not IsNothing(anexoArrays) AndAlso anexoArrays.Any Then
                        For Each key In anexoArrays
                            Dim anexoErroArray As AtividadeAnexo = New AtividadeAnexo With {.Atividade = atividade,
                                                                  .Nome = atividade.Nome + "_" + key.Key + " - " + MngGlossary.GetText("_error"),
                                                                  .AliasAnexo = errAlias + "_" + key.Key,
                                                                  .FormatoAnexo = _ModulesHelper.GenerateErrorAttachmentFormat(errAlias + "_" + key.Key),
                                                                  .TipoAnexo = Constantes.TipoAnexo.Modulo}
                            attsToSalve.Add(anexoErroArray)
                        Next
                    End If
                End If

                ' Replaces the activity's whole attachment list; when neither result nor error
                ' attachments apply, the list becomes Nothing.
                atividade.Anexos = attsToSalve

                SaveOutputs(obj, atividade)

                ' Serialized after AttachmentFormat is cleared, so this is exactly the text that
                ' is stored and hashed below.
                Dim configStr = JsonConvert.SerializeObject(obj)

                atividade.GravaConfiguracao(RESTCONFIG, configStr)
                Processo.Configuration.Atividade.Update(atividade)

                Dim node = Processo.Configuration.Node.GetInfo(atividade.PartId)

                If Not IsNothing(node) AndAlso atividade.Id = node.ActivityId Then
                    node.Title = atividade.Nome
                    node.Description = If(obj.Description, node.Description)

                    Dim hash = _ModulesHelper.ComputeHash(configStr)
                    ' The node counts as configured only when the saved text hashes to
                    ' obj.TestedHash. Any change that alters the serialized settings produces a
                    ' different hash and clears the flag.
                    node.IsConfigured = Not String.IsNullOrWhiteSpace(hash) AndAlso hash.Equals(obj.TestedHash)

                    Processo.Configuration.Node.Update(node)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Registra as saídas do módulo para posteriores utilizações nas atividades inferiores
    ''' </summary>
    Private Sub SaveOutputs(obj As DrataVia.ElvaNo.Modules.Objects.RestApi, atv As Atividade)
        ' Outputs are registered only for activities placed on a diagram part (PartId above zero).
        ' The success output is labelled like "<success text> - Name [Id]", followed by any
        ' configured error outputs.
        If atv.PartId > 0 Then
            Dim outputs As New List(Of IOutputActivityConfiguration)

            outputs.Add(New BasicOutputActivityConfiguration( _
                                                            $"{MngGlossary.GetText("success")} - {atv.Nome} [{atv.Id}]",
                                                            String.Empty))
            If obj?.ErrorOutputs?.Any = True Then
                outputs.AddRange(obj.ErrorOutputs)
            End If

            _ModulesHelper.UpdateActivityOutputsByValue(atv, outputs)
        End If
    End Sub

#End Region

#Region "Execution"

    ''' <summary>
    ''' Salva o resultado de uma execução do módulo RestApi
    ''' </summary>
    ''' <param name="itemParams">Parâmetros do contexto de execução</param>
    ''' <param name="config">Configuração do módulo usada na execução</param>
    ''' <param name="xml">Resultado da execução do módulo</param>
    Friend Sub SaveAttachment(itemParams As ItemParametro, config As DrataVia.ElvaNo.Modules.Objects.RestApi, xml As String)
        ' The user id stays 0 when nobody is logged in. The main result is stored first, then one
        ' attachment per anexoArrays entry with that entry's own XML and a "_key" alias suffix.
        Dim currUserId As Integer = 0
        If Not IsNothing(CurrentUser) Then
            currUserId = CurrentUser.Id
        End If
        SaveAttachment(itemParams, config, xml, currUserId, String.Empty)

        If Not IsNothing(anexoArrays) Then
            If anexoArrays.Any Then
                For Each key In anexoArrays
                    SaveAttachment(itemParams, config, key.Value.XML, currUserId, "_" & key.Key)

                Next
            End If
        End If

    End Sub

    ''' <summary>
    ''' concat is appended to the alias so that each extra attachment is stored under the alias
    ''' SaveConfig declared for it (DesiredAttachmentAlias plus "_key").
    ''' </summary>
    Private Sub SaveAttachment(itemParams As ItemParametro, config As DrataVia.ElvaNo.Modules.Objects.RestApi, xml As String, currUserId As Integer, concat As String)
        Dim name As String = String.Empty

        ' The activity must exist, since its name is read unconditionally inside this block.
        With Processo.Configuration.Atividade.GetInfo(itemParams.AtividadeId)
            ' Example: activity 12 running in sub-process 3 gives the name "RESTAPI <activity
            ' name> [12/3]"; without a sub-process it is "RESTAPI <activity name> [12]".
            If itemParams.SubProcessId <> 0 Then
                name = $"RESTAPI {.Nome} [{itemParams.AtividadeId}/{itemParams.SubProcessId}]"
            Else
                name = $"RESTAPI {.Nome} [{itemParams.AtividadeId}]"
            End If
        End With

        Dim anexo As New AnexoItem With {.AliasAtiv = config.DesiredAttachmentAlias & concat,
                                         .AtividadeId = itemParams.AtividadeId,
                                         .Ativo = True,
                                         .Content = xml,
                                         .Descricao = $"Resultado da execução de RestApi: {config.Name}",
                                         .Inclusao = Now,
                                         .Item = itemParams.ItemProcesso.Item,
                                         .ListaAcesso = String.Empty,
                                         .Modulo = "Rest Api",
                                         .Nome = name,
                                         .NomeArquivo = String.Empty,
                                         .ProcessoId = itemParams.ItemProcesso.ProcessoId,
                                         .TipoAnexo = Constantes.TipoAnexo.Modulo,
                                         .UserId = currUserId,
                                         .SubProcessId = ElvaNo.Services.ItemProcesso.SubProcess.GetSubProcessId(itemParams),
                                         .EtapaId = itemParams.StepId}

        ElvaNo.Services.ItemWorkflow.Anexo.Create(anexo)
    End Sub

    Friend Sub SaveErrorAttachment(itemParams As ItemParametro, config As DrataVia.ElvaNo.Modules.Objects.RestApi, response As RestApiResponse)
        ' Writes the same error status and body under the main error alias and again under each
        ' array's suffixed alias, so every declared error attachment receives the response.
        Dim currUserId As Integer = 0
        If Not IsNothing(CurrentUser) Then
            currUserId = CurrentUser.Id
        End If
        SaveErrorAttachment(itemParams, config, response, currUserId, String.Empty)
        If Not IsNothing(anexoArrays) Then
            If anexoArrays.Any Then
                For Each key In anexoArrays
                    SaveErrorAttachment(itemParams, config, response, currUserId, "_" & key.Key)
                Next
            End If
        End If

    End Sub

    Private Sub SaveErrorAttachment(itemParams As ItemParametro, config As DrataVia.ElvaNo.Modules.Objects.RestApi, response As RestApiResponse, currUserId As Integer, concat As String)
        Dim alias_name As String
        ' Only the main error attachment with no alias falls back to the activity id; suffixed
        ' ones always build on the alias plus "_key".
        If String.IsNullOrEmpty(config.DesiredAttachmentAlias) AndAlso String.IsNullOrEmpty(concat) Then
            alias_name = _ModulesHelper.GenerateErrorAttachmentAlias(itemParams.AtividadeId.ToString())
        Else
            alias_name = _ModulesHelper.GenerateErrorAttachmentAlias(config.DesiredAttachmentAlias & concat)
        End If

        Dim anexo As New AnexoItem With {.AliasAtiv = alias_name,
                                         .AtividadeId = itemParams.AtividadeId,
                                         .Ativo = True,
                                         .Content = _ModulesHelper.GenerateErrorAttachmentContent(alias_name, response.HttpStatusCode, response.Result),
                                         .Descricao = $"Resposta de erro na execução de RestApi: {config.Name}",
                                         .Inclusao = Now,
                                         .Item = itemParams.ItemProcesso.Item,
                                         .ListaAcesso = String.Empty,
                                         .Modulo = "Rest Api",
                                         .Nome = "Resposta de erro da Api",
                                         .NomeArquivo = "",
                                         .ProcessoId = itemParams.ItemProcesso.ProcessoId,
                                         .TipoAnexo = Constantes.TipoAnexo.Modulo,
                                         .UserId = currUserId,
                                         .SubProcessId = ElvaNo.Services.ItemProcesso.SubProcess.GetSubProcessId(itemParams),
                                         .EtapaId = itemParams.StepId}

        ElvaNo.Services.ItemWorkflow.Anexo.Create(anexo)
    End Sub

    ''' <summary>
    ''' Executa a chamada de um serviço REST
    ''' </summary>
    ''' <param name="config">Configuração com dados da chamada</param>
    ''' <param name="itemParams">Parâmetros do contexto de execução</param>
    Friend Function Execute(config As DrataVia.ElvaNo.Modules.Objects.RestApi, itemParams As ItemParametro) As RestApiResponse
        ' With a Nothing config nothing is sent, and the default response (status 0, Result
        ' Nothing) is returned.
        If Not IsNothing(config) Then
            Dim client As New HttpClient
            Dim request As New HttpRequestMessage
            Dim response As HttpResponseMessage = Nothing
            ' Drops arrays left by an earlier call, so one execution's attachments never include
            ' another's.
            anexoArrays = Nothing

            Try
                Dim url = ReadValue(config.Url, itemParams)

                '' ACERTA PARAMETROS JAVASCRIPT NA URL
                Dim dictParametros As New Dictionary(Of String, String)
                ' Blank keys are skipped and a repeated key keeps its last value. ReadValue takes
                ' Value when a context is given and TestValue when it is not.
                For Each param In config.Parameters
                    If Not String.IsNullOrWhiteSpace(param.Key) Then
                        If dictParametros.ContainsKey(param.Key) Then
                            dictParametros(param.Key) = ReadValue(param, itemParams)
                        Else
                            dictParametros.Add(param.Key, ReadValue(param, itemParams))
                        End If
                    End If
                Next

                ' A placeholder such as {id} consumes the parameter of that name, which is then
                ' removed so it is not also sent as a field. Example: ".../api/{id}" with id=5 and
                ' q=x becomes ".../api/5" and only q remains. Placeholders with no matching
                ' parameter stay as they are.
                If url.Contains("{") AndAlso url.Contains("}") Then
                    Dim rgxMatches As New Regex("\{(.+?)\}")
                    For Each m In rgxMatches.Matches(url)
                        Dim key = m.ToString.Replace("{", String.Empty).Replace("}", String.Empty)
                        If dictParametros.ContainsKey(key) Then
                            url = url.Replace($"{{{key}}}", dictParametros(key))
                            dictParametros.Remove(key)
                        End If
                    Next
                End If

                Dim uriBuilder As New UriBuilder(url)
                Dim queryString As Specialized.NameValueCollection = Nothing
                Dim content As String = String.Empty

                ' GET, DELETE and any non-form content type send parameters in the query, merged
                ' into the URL's existing query with same-named fields overwritten. A form body
                ' starts from an empty collection and leaves the URL query alone.
                If config.Method.Equals("GET", StringComparison.OrdinalIgnoreCase) OrElse
                    config.Method.Equals("DELETE", StringComparison.OrdinalIgnoreCase) OrElse
                    Not config.ContentType.Equals(FORM_URLENCODED_CONTENTTYPE, StringComparison.OrdinalIgnoreCase) Then
                    queryString = HttpUtility.ParseQueryString(uriBuilder.Query)
                Else
                    queryString = HttpUtility.ParseQueryString(String.Empty)
                End If

                For Each value In dictParametros.Keys
                    queryString(value) = dictParametros(value)
                Next

                If config.Method.Equals("GET", StringComparison.OrdinalIgnoreCase) OrElse
                    config.Method.Equals("DELETE", StringComparison.OrdinalIgnoreCase) OrElse
                    Not config.ContentType.Equals(FORM_URLENCODED_CONTENTTYPE, StringComparison.OrdinalIgnoreCase) Then
                    ' The rebuilt query is written back only in the query case; otherwise the
                    ' collection becomes the form body below.
                    uriBuilder.Query = queryString.ToString
                End If

                url = uriBuilder.ToString

                ' INSERE HEADERS
                If config.Headers.Any Then
                    ' Header values are templated and added without validation, so any name,
                    ' including Accept, can be set here.
                    For Each header In config.Headers
                        If Not String.IsNullOrWhiteSpace(header.Key) Then
                            request.Headers.TryAddWithoutValidation(header.Key, ReadValue(header, itemParams))
                        End If
                    Next
                End If

                ' The Accept setting applies only if no configured header already set Accept. A
                ' list such as "application/json, text/xml" adds one media type per
                ' comma-separated entry.
                If Not String.IsNullOrWhiteSpace(config.Accept) AndAlso
                Not request.Headers.Contains("Accept") Then
                    For Each accept In config.Accept.Split(","c)
                        request.Headers.Accept.Add(New System.Net.Http.Headers.MediaTypeWithQualityHeaderValue(accept.Trim()))
                    Next
                End If

                ' ACERTA CONTEUDO EXTRA

                If Not config.Method.Equals("GET", StringComparison.OrdinalIgnoreCase) AndAlso
                    Not config.Method.Equals("DELETE", StringComparison.OrdinalIgnoreCase) AndAlso
                    Not String.IsNullOrWhiteSpace(config.ContentType) Then

                    ' Form bodies are the encoded parameter collection (e.g. a=1&b=2); other types
                    ' use the templated Content. Blank content sends no body at all.
                    If config.ContentType.Equals(FORM_URLENCODED_CONTENTTYPE, StringComparison.OrdinalIgnoreCase) Then
                        content = queryString.ToString
                    Else
                        content = ReadValue(config.Content, itemParams)
                    End If

                    If Not String.IsNullOrWhiteSpace(content) Then
                        request.Content = New StringContent(content, Encoding.UTF8, config.ContentType)
                    End If
                End If

                Dim responseContent As String = String.Empty

                ' The method string is used as given, so verbs other than the standard ones also
                ' pass through.
                Dim method As New HttpMethod(config.Method)
                request.Method = method
                request.RequestUri = New Uri(url)
                ' Blocks on the asynchronous send; a transport failure ends up in the Catch below.
                response = client.SendAsync(request).Result

                Dim result As String = String.Empty

                ' With Accept set, a non-empty body with a content type is parsed on success, with
                ' the sanitized alias as root, or kept raw on failure. Without Accept, only
                ' failing responses are kept raw, and only when error attachments are wanted. A
                ' successful response then yields an empty Result.
                If Not String.IsNullOrWhiteSpace(config.Accept) Then
                    responseContent = If(response.Content?.ReadAsStringAsync.Result, String.Empty)
                    Dim type = response.Content?.Headers?.ContentType?.ToString()

                    If Not String.IsNullOrWhiteSpace(responseContent) AndAlso Not String.IsNullOrWhiteSpace(type) Then
                        If response.IsSuccessStatusCode Then
                            result = ParseApiResult(responseContent, type, SanitizeElementName(config.AttachmentAlias))
                        Else
                            result = If(responseContent, String.Empty)
                        End If
                    End If
                Else
                    If config.AttachErrorResponse AndAlso Not response.IsSuccessStatusCode Then
                        responseContent = If(response.Content?.ReadAsStringAsync.Result, String.Empty)
                        Dim type = response.Content?.Headers?.ContentType?.ToString()
                        If Not String.IsNullOrWhiteSpace(responseContent) AndAlso Not String.IsNullOrWhiteSpace(type) Then
                            result = If(responseContent, String.Empty)
                        End If
                    End If
                End If

                ' Assigning to the function name sets the return value while the logging and
                ' Finally below still run.
                Execute = New RestApiResponse(CInt(response.StatusCode), result)

                ' Non-2xx responses are logged as a warning, e.g. "[404-NotFound] Not Found:
                ' <body>", but do not throw; callers decide through IsSuccessStatusCode.
                If response?.IsSuccessStatusCode = False Then
                    responseContent = If(response.Content?.ReadAsStringAsync.Result, String.Empty)

                    Dim msg = $"[{CInt(response.StatusCode)}-{response.StatusCode}] {response.ReasonPhrase}: {responseContent} "
                    Dim evStatus = EventTypes.error_WARN
                    Dim evCodes = EventCodes.rest_error

                    Events.Raise(evStatus, "REST", msg, evCodes, Nothing)
                End If
            Catch ex As Exception
                ' Any exception, including a failed send or parse, is logged with the request line
                ' and any response received. It is then rethrown as an ApplicationException with
                ' the original exception inside.
                Dim msg = $"REST Api request error:{vbNewLine}### REQUEST ###{vbNewLine}{request?.Method} {request?.RequestUri}{vbNewLine}### RESPONSE ###{vbNewLine}{If(response?.ToString, String.Empty)}"
                Events.Raise(EventTypes.error_ERROR, "Lorvavex.API.REST", msg, EventCodes.Application_failure, Nothing)
                Throw New ApplicationException(msg, ex)
            Finally
                ' response is still Nothing when the send itself failed, hence the
                ' null-conditional call.
                response?.Dispose()
                request.Dispose()
                client.Dispose()
            End Try
        End If
    End Function

    ''' <summary>
    ''' Transforma um objeto de configuração do módulo rest api em uma configuração com valores
    ''' prontos para execução (tem todos as propriedades dinâmicas e javascript substituidos por seus
    ''' valores).
    ''' </summary>
    ''' <param name="config">Objeto de configuração original</param>
    ''' <param name="context">Contexto de execução com parâmetros a serem utilizados na substituição de valores 
    ''' das propriedades dinêmicas de campos</param>
    ''' <returns>Um objeto de configuração pronto para execução</returns>
    Friend Function PrepareConfig(config As DrataVia.ElvaNo.Modules.Objects.RestApi,
                                  context As ItemParametro) As String

        ' Dynamic fields are resolved once on a clone, so the original config is left untouched.
        If IsNothing(config) Then Throw New ArgumentNullException("config")
        If IsNothing(context) Then Throw New ArgumentNullException("context")

        Dim result = config.Clone()
        result.Url = ReadValue(result.Url, context)
        result.Content = ReadValue(result.Content, context)

        If result.Parameters?.Any Then
            For Each param In result.Parameters
                param.Value = ReadValue(param.Value, context)
                ' Copying the resolved Value into TestValue makes ReadValue return the same text
                ' later whether or not a context is passed.
                param.TestValue = param.Value
            Next
        End If

        If result.Headers?.Any Then
            For Each header In result.Headers
                header.Value = ReadValue(header.Value, context)
                header.TestValue = header.Value
            Next
        End If

        Dim serialized = JsonConvert.SerializeObject(result)
        Return serialized
    End Function

    ''' <summary>
    ''' Transforma um objeto de configuração serializado em um objeto de configuração
    ''' </summary>
    ''' <param name="prepared">Objeto de configuração serializado</param>
    ''' <returns>Um Objeto de configuração</returns>
    Friend Function ParsePreparedConfig(prepared As String) As DrataVia.ElvaNo.Modules.Objects.RestApi
        ' Turns the JSON produced by PrepareConfig back into a configuration object.
        If IsNothing(prepared) Then Throw New ArgumentNullException("prepared")
        Dim result = JsonConvert.DeserializeObject(Of DrataVia.ElvaNo.Modules.Objects.RestApi)(prepared)
        Return result
    End Function

    Private Function ReadValue(item As DrataVia.ElvaNo.Modules.Objects.RestApi.ParamInfo, context As ItemParametro) As String
        ' A Nothing context marks a test run, which uses TestValue; real runs use Value. Either
        ' text then goes through Tools.TrataCamposDinamicos.
        Dim value = If(IsNothing(context), item.TestValue, item.Value)
        Return ReadValue(value, context)
    End Function

    Private Function ReadValue(value As String, context As ItemParametro) As String
        Return Tools.TrataCamposDinamicos(value, context)
    End Function

#End Region

#Region "Sanitization"

    ''' <summary>
    ''' Every run of characters other than ASCII letters and digits becomes one underscore, e.g.
    ''' "Dados do cliente" gives "Dados_do_cliente" and "a--b" gives "a_b". Nothing becomes an empty
    ''' string.
    ''' </summary>
    Private Function SanitizeElementName(name As String) As String
        Dim result = String.Empty

        Dim unaccent = Library.Text.RemoveAccents(If(name, String.Empty))
        Dim pattern = "(?is)[^a-z0-9]+"
        result = Regex.Replace(unaccent, pattern, "_")

        Return result
    End Function

#End Region

#Region "Format"

    ''' <summary>
    ''' Derives the main result's format into config.AttachmentFormat, and each array entry's format
    ''' under a root of the alias plus "_key". SaveConfig later copies these onto the attachment
    ''' records.
    ''' </summary>
    Friend Sub SetAttachmentConfiguration(config As DrataVia.ElvaNo.Modules.Objects.RestApi, xml As String)
        Dim result = String.Empty
        Dim headers As New List(Of String)

        If Not IsNothing(config) Then
            config.AttachmentFormat = ParseXMLConfig(config, xml)
            If Not IsNothing(anexoArrays) Then
                If anexoArrays.Any Then
                    For Each key In anexoArrays
                        anexoArrays.Item(key.Key).Format = ParseXMLConfig(config, key.Value.XML, "_" & key.Key)
                    Next
                End If
            End If

        End If

    End Sub

    Private Function ParseXMLConfig(config As DrataVia.ElvaNo.Modules.Objects.RestApi, xml As String, Optional concat As String = "") As String
        Dim result = String.Empty
        Dim headers As New List(Of String)

        If Not String.IsNullOrWhiteSpace(xml) Then

            ' Any parse or naming failure is swallowed, and an empty format is returned instead.
            Try
                Dim source = XElement.Parse(xml)
                Dim rootnode = SanitizeElementName(config.AttachmentAlias) & concat

                source.Name = rootnode

                Dim target = New XElement(rootnode)
                ' Element and text nodes are taken in document order; attributes are reached
                ' through their elements in GetConfigNode.
                Dim nodes = (source.DescendantNodes.Where(
                    Function(n) n.NodeType = System.Xml.XmlNodeType.Element OrElse n.NodeType = System.Xml.XmlNodeType.Text)).
                        Select(Function(n) n).ToArray

                For Each node In nodes
                    Dim eles = GetConfigNode(node)
                    For Each ele In eles
                        ' Descriptors are deduplicated by lower-cased name, so repeated array
                        ' items or differently cased tags yield a single field, the first one met.
                        If Not IsNothing(ele) AndAlso Not headers.Contains(ele.Name.LocalName.ToLowerInvariant()) Then
                            headers.Add(ele.Name.LocalName.ToLowerInvariant())
                            ' Strips the "root__" prefix, e.g. "Pedido__cliente__id" becomes
                            ' "cliente__id".
                            ele.Name = ele.Name.LocalName.Replace(String.Format(rootnode & "__"), String.Empty)
                            target.Add(ele)
                        End If
                    Next
                Next

                result = target.ToString
            Catch ex As Exception
            End Try
        End If

        Return result
    End Function

    Friend Function GetConfigNode(node As XNode) As IEnumerable(Of XElement)
        Dim result As New List(Of XElement)

        If Not IsNothing(node) Then
            If node.NodeType = Xml.XmlNodeType.Text OrElse node.NodeType = Xml.XmlNodeType.Element Then
                Dim str = String.Empty
                Dim type = "A"
                Dim sourcepath = GetFullName(node)
                Dim targetname As String = String.Empty

                If node.NodeType = Xml.XmlNodeType.Text Then
                    Dim txt = TryCast(node, XText)

                    If Not IsNothing(txt) AndAlso Not String.IsNullOrWhiteSpace(txt.Value) Then
                        str = txt.Value
                    End If

                    ' Both "/" and "/@" become "__", e.g. "Pedido/cliente/@id" gives the element
                    ' name "Pedido__cliente__id".
                    targetname = Regex.Replace(sourcepath, "/@{0,1}", "__")
                    If Not String.IsNullOrWhiteSpace(str) AndAlso IsNumeric(str) Then
                        type = "N"
                    End If

                    result.Add(New XElement(targetname, New XAttribute("type", type),
                                        New XAttribute("pkey", "0"),
                                        New XAttribute("sourcepath", sourcepath)))
                Else
                    If node.NodeType = Xml.XmlNodeType.Element Then
                        Dim ele = TryCast(node, XElement)
                        For Each att In ele.Attributes
                            type = "A"
                            sourcepath = GetFullName(node) & "/@" & att.Name.LocalName
                            str = att.Value
                            targetname = Regex.Replace(sourcepath, "/@{0,1}", "__")
                            If Not String.IsNullOrWhiteSpace(str) AndAlso IsNumeric(str) Then
                                type = "N"
                            End If
                            result.Add(New XElement(targetname, New XAttribute("type", type),
                                            New XAttribute("pkey", "0"),
                                            New XAttribute("sourcepath", sourcepath)))
                        Next
                    End If
                End If
            End If

        End If

        Return result
    End Function

    ''' <summary>
    ''' Builds a slash-separated path of element local names from the root down. A text node adds no
    ''' name of its own and takes its parent's path, e.g. the text inside &lt;nome&gt; under
    ''' &lt;cliente&gt; under root &lt;Pedido&gt; gives "Pedido/cliente/nome".
    ''' </summary>
    Private Function GetFullName(node As XNode) As String
        Dim result As String = String.Empty

        If node.NodeType = Xml.XmlNodeType.Element Then
            result = (TryCast(node, XElement)).Name.LocalName
        End If

        If Not IsNothing(node.Parent) Then
            Dim r = GetFullName(node.Parent)
            If String.IsNullOrWhiteSpace(result) Then
                result = r
            Else
                result = r & "/" & result
            End If
        End If

        Return result
    End Function

#End Region

End Module
End Namespace
