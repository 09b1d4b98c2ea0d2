' Keeps a REST call configuration as JSON on a workflow activity, sends the configured HTTP
' request while a process item runs, and stores the response as XML attachments on that item.
' ReadConfig and SaveConfig load and store the JSON; SaveConfig also rebuilds the activity's
' attachment declarations and outputs, and marks the node configured only when the hash of the
' JSON it writes equals the TestedHash that ReadConfig set. Execute resolves dynamic fields, fills
' URL and body placeholders, sends the request and, for a JSON body with Accept set, has
' ParseApiResult turn it into XML. ParseApiResult also records nested arrays in the module-level
' anexoArrays. SaveAttachment, SaveErrorAttachment and SaveConfig add one attachment per entry
' found there, so their output depends on what the last Execute left. PrepareConfig and
' ParsePreparedConfig carry a copy of the configuration with its dynamic values already resolved.
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text.RegularExpressions
Imports System.Web.HttpUtility
Imports System.Xml
Imports System.Xml.Linq
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Converters
Imports Newtonsoft.Json.Linq
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Constantes
Imports DrataVia.WFWorkflow.Objects.Execucao
Imports DrataVia.WFWorkflow.Modules.Objects.ServiceModules
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.AccessManagement.AdvancedManagement
Imports ProcessoSvcs = DrataVia.WFWorkflow.Services.Processo.Configuration


Namespace ServiceModules

    ''' <summary>
    ''' Compatibility Layer for RestApi for TEST USE ONLY
    ''' DO NOT USE!
    ''' </summary>
    ''' <remarks></remarks>
    <Obsolete("This module is obsolete use Library.Services.RESTServices")>
    Partial Public Module RestApiCompatibility
        ''' <summary>
        ''' Key under which the serialized RestApi is read with LeConfiguracao and written with
        ''' GravaConfiguracao.
        ''' </summary>
        Private Const RESTCONFIG As String = "restconfig"
        ''' <summary>
        ''' Compared case-insensitively with ContentType in Execute to decide whether parameters go
        ''' into the request body instead of the query string.
        ''' </summary>
        Private Const FORM_URLENCODED_CONTENTTYPE As String = "application/x-www-form-urlencoded"
        Private Const CONTENTTYPE As String = "Content-Type"
        ''' <summary>
        ''' Module-level, so it is shared by every caller, and emptied at the start of each
        ''' Execute. Each entry adds one attachment whose alias is the main alias plus "_" and the
        ''' entry key, in SaveConfig, SaveAttachment and SaveErrorAttachment alike.
        ''' </summary>
        Private anexoArrays As New Dictionary(Of String, RestApiAdditionalAttachements)

        ''' <summary>
        ''' Reads the configuration of an Activity.
        ''' </summary>
        ''' <param name="atividadeId">The Activity's ID.</param>
        ''' <returns>A RestApi configuration; or Nothing if the Activity does not exist.</returns>
        ''' <remarks></remarks>
        Friend Function ReadConfig(atividadeId As Integer) As RestApi
            ' Stays Nothing when the activity is not found, so callers can tell a missing activity
            ' from an unconfigured one.
            Dim obj As RestApi = Nothing
            Dim act = ProcessoSvcs.Atividade.GetInfo(atividadeId)
            If (act IsNot Nothing) Then
                ' An activity that was never saved has no stored JSON and gets a fresh RestApi
                ' that carries only Id and Name.
                Dim ser = act.LeConfiguracao(Of String)(RESTCONFIG, String.Empty)
                If Not String.IsNullOrWhiteSpace(ser) Then
                    obj = Newtonsoft.Json.JsonConvert.DeserializeObject(Of RestApi)(ser)
                    Dim part = ProcessoSvcs.Node.GetInfo(act.PartId)
                    ' TestedHash is carried only while this activity's own node is already
                    ' configured, so SaveConfig can keep that flag when the JSON has not changed
                    ' since.
                    If (part IsNot Nothing AndAlso act.Id = part.ActivityId AndAlso part.IsConfigured) Then
                        obj.TestedHash = _ModulesHelper.ComputeHash(ser)
                    End If
                    ' The alias and format are rebuilt from the activity's attachments, not from
                    ' the stored JSON, because SaveConfig clears AttachmentFormat before
                    ' serializing; aliases beginning with "error_" are skipped.
                    obj.DesiredAttachmentAlias = String.Empty
                    obj.AttachmentFormat = String.Empty
                    If act.Anexos IsNot Nothing AndAlso act.Anexos.Count > 0 Then
                        Dim anex = act.Anexos.Where(Function(a) Not a.AliasAnexo.StartsWith("error_")).FirstOrDefault()
                        If (anex IsNot Nothing) Then
                            obj.DesiredAttachmentAlias = anex.AliasAnexo
                            obj.AttachmentFormat = If(anex.FormatoAnexo, String.Empty)
                        End If
                    End If
                Else
                    obj = New RestApi()
                End If
                ' Set in both branches so the result always names the activity it was read from.
                obj.Id = atividadeId
                obj.Name = act.Nome

            End If
            Return obj
        End Function

        ''' <summary>
        ''' Saves a Rest Api configuration.
        ''' </summary>
        ''' <param name="obj">The configuration object to save.</param>
        ''' <remarks></remarks>
        Friend Sub SaveConfig(obj As RestApi)
            ' Nothing, or an Id of zero or less, is ignored without error.
            If obj IsNot Nothing AndAlso obj.Id > 0 Then
                Dim atv = ProcessoSvcs.Atividade.GetInfo(obj.Id)
                If atv IsNot Nothing Then
                    ' The fallback "REST" also becomes the base of every attachment name and the
                    ' node title set below.
                    atv.Nome = If(String.IsNullOrWhiteSpace(obj.Name), "REST", obj.Name)
                    Dim attaches As List(Of AtividadeAnexo) = Nothing
                    ' The main result attachment is declared only when both Accept and
                    ' AttachmentFormat are set; otherwise attaches stays Nothing unless an error
                    ' attachment is added later.
                    If Not String.IsNullOrWhiteSpace(obj.Accept) AndAlso Not String.IsNullOrWhiteSpace(obj.AttachmentFormat) Then
                        attaches = New List(Of AtividadeAnexo)({
                                                               New AtividadeAnexo() With {
                                                                .Atividade = atv,
                                                                .Nome = atv.Nome,
                                                                .AliasAnexo = obj.DesiredAttachmentAlias,
                                                                .FormatoAnexo = obj.AttachmentFormat,
                                                                .TipoAnexo = TipoAnexo.ExecTag
                                                               }
                                                          })
                        ' Adds one declaration per array kept by the last run. Example: alias
                        ' "resp" and entry key "orders" give alias "resp_orders", the same alias
                        ' that SaveAttachment writes to.
                        If Not IsNothing(anexoArrays) AndAlso anexoArrays.Any Then
                            For Each anexoItem In anexoArrays
                                Dim anexo As New AtividadeAnexo() With {
                                                                .Atividade = atv,
                                                                .Nome = atv.Nome & "_" & anexoItem.Key,
                                                                .AliasAnexo = obj.DesiredAttachmentAlias & "_" & anexoItem.Key,
                                                                .FormatoAnexo = anexoArrays(anexoItem.Key).Format,
                                                                .TipoAnexo = TipoAnexo.ExecTag
                                                               }
                                ' The format comes from the entry; SanitizeAnexoArrays creates
                                ' entries with an empty format, so it stays empty unless
                                ' SetFormatValue was called.
                                attaches.Add(anexo)
                            Next
                        End If

                        ' Cleared after it was used for the declaration, so the stored JSON omits
                        ' it and ReadConfig restores it from the attachment.
                        obj.AttachmentFormat = String.Empty
                    End If

                    ' The error alias is built from the activity id when no result attachment is
                    ' declared, and from the desired alias otherwise. SaveErrorAttachment makes
                    ' its own choice at run time, based on whether DesiredAttachmentAlias is
                    ' empty.
                    If obj.AttachErrorResponse Then
                        Dim errorAlias As String
                        If attaches Is Nothing Then
                            errorAlias = _ModulesHelper.GenerateErrorAttachmentAlias(atv.Id.ToString())
                        Else
                            errorAlias = _ModulesHelper.GenerateErrorAttachmentAlias(obj.DesiredAttachmentAlias)
                        End If
                        Dim errorattach = New AtividadeAnexo() With {
                            .Atividade = atv,
                            .Nome = atv.Nome & " - " & MngGlossary.GetText("_error"),
                            .AliasAnexo = errorAlias,
                            .FormatoAnexo = _ModulesHelper.GenerateErrorAttachmentFormat(errorAlias),
                            .TipoAnexo = TipoAnexo.ExecTag
                        }
                        If (attaches Is Nothing) Then
                            attaches = New List(Of AtividadeAnexo)({
                                                                   errorattach
                                                              })
                        Else
                            attaches.Add(errorattach)
                        End If
                        ' Each array entry also gets an error declaration whose alias is
                        ' errorAlias plus "_" and the key.
                        If Not IsNothing(anexoArrays) AndAlso anexoArrays.Any Then
                            For Each anexoItem In anexoArrays
                                Dim anexo = New AtividadeAnexo() With {
                                     .Atividade = atv,
                                     .Nome = atv.Nome & "_" & anexoItem.Key & " - " & MngGlossary.GetText("_error"),
                                     .AliasAnexo = errorAlias & "_" & anexoItem.Key,
                                     .FormatoAnexo = _ModulesHelper.GenerateErrorAttachmentFormat(errorAlias & "_" & anexoItem.Key),
                                     .TipoAnexo = TipoAnexo.ExecTag
                                 }
                                attaches.Add(anexo)
                            Next
                        End If

                    End If
                    ' Replaces the whole attachment list; it is Nothing when neither a result nor
                    ' an error attachment was declared.
                    atv.Anexos = attaches

                    ' Outputs are synced before the JSON is written.
                    SaveOutputs(obj, atv)

                    ' Serialized after AttachmentFormat was cleared, so the hash below is computed
                    ' over exactly what is stored.
                    Dim strObj As String = Newtonsoft.Json.JsonConvert.SerializeObject(obj)
                    atv.GravaConfiguracao(RESTCONFIG, strObj)
                    ProcessoSvcs.Atividade.Update(atv)
                    Dim part = ProcessoSvcs.Node.GetInfo(atv.PartId)
                    ' Only the node whose ActivityId is this activity is renamed and re-flagged.
                    If part IsNot Nothing AndAlso atv.Id = part.ActivityId Then
                        part.Title = atv.Nome
                        ' A Nothing Description leaves the node's existing description in place.
                        part.Description = If(obj.Description, part.Description)
                        Dim hash As String = _ModulesHelper.ComputeHash(strObj)
                        ' Any difference between the saved JSON and the tested one leaves the node
                        ' unconfigured until it is tested again.
                        part.IsConfigured = Not String.IsNullOrWhiteSpace(hash) AndAlso hash.Equals(obj.TestedHash)
                        ProcessoSvcs.Node.Update(part)
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Builds the wanted outputs, one success output plus the configured error outputs, and
        ''' syncs them; it does nothing for an activity without a node.
        ''' </summary>
        Private Sub SaveOutputs(obj As RestApi, atv As Atividade)
            If atv.PartId > 0 Then
                Dim configs As New List(Of IOutputActivityConfiguration)
                ' The success output's empty Value is its match key in
                ' UpdateActivityOutputsByValue, so renaming the activity updates that row instead
                ' of adding one. Its title is built from the glossary text, name and id, for
                ' example "success - REST [12]".
                configs.Add(New BasicOutputActivityConfiguration(String.Format("{0} - {1} [{2}]", MngGlossary.GetText("success"), atv.Nome, atv.Id), String.Empty))
                If obj?.ErrorOutputs?.Any() = True Then
                    configs.AddRange(obj.ErrorOutputs)
                End If
                UpdateActivityOutputsByValue(atv, configs)
            End If
        End Sub

        ''' <summary>
        ''' Saves the XML output in a set of attachments.
        ''' </summary>
        ''' <param name="itemParams">Execution context.</param>
        ''' <param name="config">Configuration object.</param>
        ''' <param name="xml">The XML data to save.</param>
        ''' <remarks></remarks>
        Friend Sub SaveAttachment(itemParams As ItemParametro, config As RestApi, xml As String)
            ' Stays 0 when no user is logged in, as in scheduled runs.
            Dim currUserId As Int32 = 0
            If UserInfoManager.CurrentUser IsNot Nothing Then
                currUserId = UserInfoManager.CurrentUser.Id
            End If
            ' The main attachment uses the passed XML and no suffix; each array entry is saved
            ' with its own XML and the suffix "_" plus its key.
            SaveAttachment(itemParams, config, xml, currUserId, String.Empty)
            If Not IsNothing(anexoArrays) AndAlso anexoArrays.Any Then
                For Each anexoItem In anexoArrays
                    SaveAttachment(itemParams, config, anexoItem.Value.XML, currUserId, "_" & anexoItem.Key)
                Next
            End If
        End Sub

        Private Sub SaveAttachment(itemParams As ItemParametro, config As RestApi, xml As String, currUserId As Integer, concat As String)
            Dim anxName As String = String.Empty
            Dim atv = ProcessoSvcs.Atividade.GetInfo(itemParams.AtividadeId)
            ' The sub-process id is shown only when it is nonzero: for example "RESTAPI Orders
            ' [12/3]" versus "RESTAPI Orders [12]".
            If itemParams.SubProcessId <> 0 Then
                anxName = String.Format("RESTAPI {0} [{1}/{2}]", atv.Nome, itemParams.AtividadeId, itemParams.SubProcessId)
            Else
                anxName = String.Format("RESTAPI {0} [{1}]", atv.Nome, itemParams.AtividadeId)
            End If

            ' AliasAtiv must equal an alias declared by SaveConfig, the desired alias plus the
            ' same suffix, for the content to reach that declaration.
            Dim newAnex = New AnexoItem() With {
                .AliasAtiv = config.DesiredAttachmentAlias & concat,
                .AtividadeId = itemParams.AtividadeId,
                .Ativo = True,
                .Content = xml,
                .Descricao = String.Format("Resultado da execução de RestApi: {0}", config.Name),
                .Inclusao = Now(),
                .Item = itemParams.ItemProcesso.Item,
                .ListaAcesso = String.Empty,
                .Modulo = "Rest Api",
                .Nome = anxName,
                .NomeArquivo = String.Empty,
                .ProcessoId = itemParams.ItemProcesso.ProcessoId,
                .TipoAnexo = TipoAnexo.ExecTag,
                .UserId = currUserId,
                .SubProcessId = DrataVia.WFWorkflow.Services.ItemProcesso.SubProcess.GetSubProcessId(itemParams),
                .EtapaId = itemParams.StepId
                }
            DrataVia.WFWorkflow.Services.ItemWorkflow.Anexo.Create(newAnex)
        End Sub

        ''' <summary>
        ''' Writes the same error response once for the main alias and once per array entry; only
        ''' the alias differs.
        ''' </summary>
        Friend Sub SaveErrorAttachment(itemParams As ItemParametro, config As RestApi, response As RestApiResponse)
            Dim currUserId As Int32 = 0
            If UserInfoManager.CurrentUser IsNot Nothing Then
                currUserId = UserInfoManager.CurrentUser.Id
            End If
            SaveErrorAttachment(itemParams, config, response, currUserId, String.Empty)
            If Not IsNothing(anexoArrays) AndAlso anexoArrays.Any Then
                For Each anexoItem In anexoArrays
                    SaveErrorAttachment(itemParams, config, response, currUserId, "_" & anexoItem.Key)
                Next
            End If
        End Sub

        Private Sub SaveErrorAttachment(itemParams As ItemParametro, config As RestApi, response As RestApiResponse, currUserId As Int32, concat As String)
            Dim errorAlias As String
            ' Only the main error attachment with an empty desired alias falls back to the
            ' activity id; entry attachments use alias plus suffix even then, for example
            ' "_orders".
            If String.IsNullOrEmpty(config.DesiredAttachmentAlias) AndAlso String.IsNullOrEmpty(concat) Then
                errorAlias = _ModulesHelper.GenerateErrorAttachmentAlias(itemParams.AtividadeId.ToString())
            Else
                errorAlias = _ModulesHelper.GenerateErrorAttachmentAlias(config.DesiredAttachmentAlias & concat)
            End If

            Dim newAnex = New AnexoItem() With {
                 .AliasAtiv = errorAlias,
                 .AtividadeId = itemParams.AtividadeId,
                 .Ativo = True,
                 .Content = _ModulesHelper.GenerateErrorAttachmentContent(errorAlias, response.HttpStatusCode, response.Result),
                 .Descricao = String.Format("Resposta de erro na execução de RestApi: {0}", config.Name),
                 .Inclusao = Now(),
                 .Item = itemParams.ItemProcesso.Item,
                 .ListaAcesso = String.Empty,
                 .Modulo = "Rest Api",
                 .Nome = "Resposta de erro da Api",
                 .NomeArquivo = "",
                 .ProcessoId = itemParams.ItemProcesso.ProcessoId,
                 .TipoAnexo = TipoAnexo.ExecTag,
                 .UserId = currUserId,
                 .SubProcessId = DrataVia.WFWorkflow.Services.ItemProcesso.SubProcess.GetSubProcessId(itemParams),
                 .EtapaId = itemParams.StepId
             }
            DrataVia.WFWorkflow.Services.ItemWorkflow.Anexo.Create(newAnex)
        End Sub

        ''' <summary>
        ''' Executes the Rest Api configuration.
        ''' </summary>
        ''' <param name="config">A configuration instance.</param>
        ''' <param name="itemParams">The execution context.</param>
        ''' <returns>An instance of <see cref="RestApiResponse"/>.</returns>
        ''' <remarks></remarks>
        Friend Function Execute(config As RestApi, itemParams As ItemParametro) As RestApiResponse
            ' Returned unchanged when config is Nothing: status 0, Result Nothing, and
            ' IsSuccessStatusCode False.
            Dim response As New RestApiResponse()

            If config IsNot Nothing Then
                Dim client = New HttpClient()

                Dim request = New HttpRequestMessage()
                Dim result As HttpResponseMessage = Nothing
                ' ParseApiResult refills this only for a successful response with a body and
                ' Accept set; any other outcome leaves no extra entries for the save methods.
                anexoArrays = Nothing

                Try

                    ' Dynamic fields in the URL are resolved first, and the {name} placeholders
                    ' are filled from parameters after that.
                    Dim Url As String = ReadValue(config.Url, itemParams)

                    Dim paraDic As New Dictionary(Of String, String)

                    ' Blank keys are skipped, and a repeated key keeps its last value.
                    For Each para In config.Parameters
                        If Not String.IsNullOrWhiteSpace(para.Key) Then
                            If paraDic.ContainsKey(para.Key) Then
                                paraDic(para.Key) = ReadValue(para, itemParams)
                            Else
                                paraDic.Add(para.Key, ReadValue(para, itemParams))
                            End If

                        End If
                    Next

                    ' Each placeholder that matches a parameter is replaced by the escaped value,
                    ' and that parameter is removed so it is not also sent in the query. Example:
                    ' ".../orders/{id}" with id "a b" becomes ".../orders/a%20b". Placeholders
                    ' that do not match stay as written.
                    If Url.Contains("{") AndAlso Url.Contains("}") Then
                        Dim reg = New Regex("\{(.+?)\}")
                        For Each match In reg.Matches(Url)
                            Dim key As String = match.ToString().Replace("{", String.Empty).Replace("}", String.Empty)
                            If paraDic.ContainsKey(key) Then
                                Url = Url.Replace(String.Format("{{{0}}}", key), Uri.EscapeDataString(If(paraDic(key), String.Empty)))
                                paraDic.Remove(key)
                            End If
                        Next
                    End If

                    Dim uriBuilder = New UriBuilder(Url)
                    Dim nvc As Specialized.NameValueCollection = Nothing
                    Dim content As String = String.Empty

                    ' For GET, DELETE or a content type other than form data, the URL's own query
                    ' is kept and the parameters are merged into it; for a form post the
                    ' collection starts empty and only feeds the body.
                    If config.Method.Equals("GET", StringComparison.OrdinalIgnoreCase) OrElse
                        config.Method.Equals("DELETE", StringComparison.OrdinalIgnoreCase) OrElse
                        Not config.ContentType.Equals(FORM_URLENCODED_CONTENTTYPE, StringComparison.OrdinalIgnoreCase) Then
                        nvc = ParseQueryString(uriBuilder.Query)
                    Else
                        nvc = ParseQueryString("")
                    End If

                    ' Parameters overwrite query keys of the same name.
                    For Each key In paraDic.Keys
                        nvc.Item(key) = paraDic(key)
                    Next

                    If config.Method.Equals("GET", StringComparison.OrdinalIgnoreCase) OrElse
                        config.Method.Equals("DELETE", StringComparison.OrdinalIgnoreCase) OrElse
                        Not config.ContentType.Equals(FORM_URLENCODED_CONTENTTYPE, StringComparison.OrdinalIgnoreCase) Then

                        ' The collection from ParseQueryString serializes URL-encoded; for form
                        ' posts the URL's original query is left as it was.
                        uriBuilder.Query = nvc.ToString()
                    End If

                    Url = uriBuilder.ToString()

                    ' TryAddWithoutValidation returns False for headers that cannot go on the
                    ' request, such as content headers, and those are dropped.
                    If config.Headers.Any Then
                        For Each header In config.Headers
                            If Not String.IsNullOrWhiteSpace(header.Key) Then
                                request.Headers.TryAddWithoutValidation(header.Key, ReadValue(header, itemParams))
                            End If
                        Next
                    End If

                    ' Accept from the configuration applies only when no header named Accept was
                    ' configured; it is a comma-separated list with each entry trimmed.
                    If Not String.IsNullOrWhiteSpace(config.Accept) AndAlso
                        Not request.Headers.Contains("Accept") Then
                        For Each acphead As String In config.Accept.Split(","c)
                            request.Headers.Accept.Add(New MediaTypeWithQualityHeaderValue(acphead.Trim()))
                        Next
                    End If

                    ' A body is sent only for methods other than GET and DELETE, and only when a
                    ' content type is set.
                    If Not config.Method.Equals("GET", StringComparison.OrdinalIgnoreCase) AndAlso
                        Not config.Method.Equals("DELETE", StringComparison.OrdinalIgnoreCase) AndAlso
                        Not String.IsNullOrWhiteSpace(config.ContentType) Then

                        If config.ContentType.Equals(FORM_URLENCODED_CONTENTTYPE, StringComparison.OrdinalIgnoreCase) Then
                            ' A form body is the encoded parameter collection; any other body is
                            ' the resolved Content template.
                            content = nvc.ToString()
                        Else
                            content = ReadValue(config.Content, itemParams)
                        End If

                        ' Unlike in the URL, parameter values go into the body without escaping.
                        If content.Contains("{") AndAlso content.Contains("}") Then
                            Dim reg = New Regex("\{(.+?)\}")
                            For Each match In reg.Matches(content)
                                Dim key As String = match.ToString().Replace("{", String.Empty).Replace("}", String.Empty)
                                If paraDic.ContainsKey(key) Then
                                    content = content.Replace(String.Format("{{{0}}}", key), paraDic(key))
                                    paraDic.Remove(key)
                                End If
                            Next
                        End If

                        ' A blank body means no content is sent, so no Content-Type header is sent
                        ' either.
                        If Not String.IsNullOrWhiteSpace(content) Then
                            request.Content = New StringContent(content, Text.Encoding.UTF8, config.ContentType)
                        End If
                    End If

                    Dim svcResp As String = String.Empty

                    ' Any method name is accepted here, for example PATCH.
                    request.Method = New HttpMethod(config.Method)
                    request.RequestUri = New Uri(Url)
                    ' Blocks until the response arrives; network failures surface here and are
                    ' handled by the Catch below.
                    result = client.SendAsync(request).Result
                    Dim xml As String = String.Empty
                    ' With Accept set, a successful body becomes XML and an error body is kept as
                    ' received. Without Accept, the body is read only for an error response when
                    ' AttachErrorResponse is set. In every case, a body with no Content-Type is
                    ' dropped.
                    If Not String.IsNullOrWhiteSpace(config.Accept) Then
                        svcResp = If(result.Content?.ReadAsStringAsync().Result, String.Empty)
                        Dim contentType As String = result.Content?.Headers?.ContentType?.ToString()
                        If Not String.IsNullOrWhiteSpace(svcResp) AndAlso Not String.IsNullOrWhiteSpace(contentType) Then
                            If result.IsSuccessStatusCode Then
                                xml = ParseApiResult(svcResp, contentType, SanitizeElementName(config.AttachmentAlias))
                            Else
                                xml = If(svcResp, String.Empty)
                            End If
                        End If
                    Else
                        If config.AttachErrorResponse AndAlso Not result.IsSuccessStatusCode Then
                            svcResp = If(result.Content?.ReadAsStringAsync().Result, String.Empty)
                            Dim contentType As String = result.Content?.Headers?.ContentType?.ToString()
                            If Not String.IsNullOrWhiteSpace(svcResp) AndAlso Not String.IsNullOrWhiteSpace(contentType) Then
                                xml = If(svcResp, String.Empty)
                            End If
                        End If
                    End If
                    response = New RestApiResponse(result.StatusCode, xml)

                    ' An error status raises a monitoring event but does not throw; callers read
                    ' the status from the returned response.
                    If result?.IsSuccessStatusCode = False Then
                        svcResp = If(result.Content?.ReadAsStringAsync().Result, String.Empty)
                        Dim error_msg = String.Format("[{0}-{1}] {2}: {3} ", CInt(result.StatusCode), result.StatusCode, result.ReasonPhrase, svcResp)
                        ' Report the error
                        Monitoring.Events.Raise(Monitoring.EventTypes.ErrConfig, "REST", error_msg, Monitoring.EventCodes._107000_ITEMPROCESS__CREATE_PROCESSITEM, Nothing)
                    End If


                Catch ex As Exception
                    ' The message holds the request line and, when a response exists, its status
                    ' line and headers; the original exception is kept as the inner exception.
                    Dim message As String = String.Format("REST Api request error:{0}### REQUEST ###{1}{2}{3}### RESPONSE ###{4}{5}", vbNewLine, vbNewLine, String.Format("{0} {1}", request?.Method, request?.RequestUri), vbNewLine, vbNewLine, If(result?.ToString(), String.Empty))
                    Monitoring.Events.Raise(Monitoring.EventTypes.Error, "Lorvavex.API.REST", message, Monitoring.EventCodes._111000_OTHERS___GENERAL_ERROR, Nothing)
                    Throw New ApplicationException(message, ex)
                Finally
                    ' Runs on every path; the returned response holds only strings, so nothing
                    ' depends on these objects after disposal.
                    result?.Dispose()
                    request.Dispose()
                    client.Dispose()
                End Try

            End If

            Return response
        End Function

        ''' <summary>
        ''' The response body as XML whose root is rootName: a JSON body is converted (each array
        ''' wrapped in one element of "item" children, and the arrays found besides the last kept as
        ''' extra attachments by SanitizeAnexoArrays); an XML body is taken as it is.
        ''' </summary>
        Private Function ParseApiResult(content As String, contentType As String, rootName As String) As String
            ' Any content type without "json" in it, such as an XML body, is parsed as XML by
            ' SetRootName; renew clears anexoArrays so that no extra attachments come from this
            ' run.
            If contentType.IndexOf("json", StringComparison.OrdinalIgnoreCase) < 0 Then
                SanitizeAnexoArrays(Nothing, rootName, True)
                Return SetRootName(content, rootName)
            End If

            ' The converter wraps the converted object in a "result" element; SetRootName then
            ' renames that root to rootName.
            Dim converter As New SingleArrayNodeXmlConverter() With {.DeserializeRootElementName = "result"}
            ' The converter reads an object, so a body that is an array is put under "item".
            Dim json As String = If(content.TrimStart().StartsWith("["), "{""item"":" & content & "}", content)
            Dim doc As Xml.XmlDocument = JsonConvert.DeserializeObject(Of Xml.XmlDocument)(json, converter)
            ' The converter filled _arrays while deserializing.
            SanitizeAnexoArrays(converter._arrays, rootName, True)
            Return SetRootName(doc.OuterXml, rootName)
        End Function

        ''' <summary>
        ''' Removes accents and turns each run of characters other than letters and digits into one
        ''' underscore: "Resultado Pedido-1" becomes "Resultado_Pedido_1".
        ''' </summary>
        Private Function SanitizeElementName(name As String) As String
            Return Regex.Replace(DrataVia.Library.Text.RemoveAccents(If(name, String.Empty)), "(?is)[^a-z0-9]+", "_")
        End Function

        ''' <summary>
        ''' Before conversion, each JSON array is wrapped in an object with a single "item"
        ''' property, so {"a":[1,2]} becomes
        ''' &lt;a&gt;&lt;item&gt;1&lt;/item&gt;&lt;item&gt;2&lt;/item&gt;&lt;/a&gt;. The pieces it
        ''' wraps are kept for SanitizeAnexoArrays.
        ''' </summary>
        Private Class SingleArrayNodeXmlConverter
            Inherits XmlNodeConverter

            ''' <summary>
            ''' Keys are random GUIDs; entries are added in the order the wrapping happens. Each
            ''' value is the token now holding the wrapper, which is the JProperty when the array
            ''' was a property value.
            ''' </summary>
            Friend _arrays As New Dictionary(Of String, JToken)

            Public Overrides Function ReadJson(reader As JsonReader, objectType As Type, existingValue As Object, serializer As JsonSerializer) As Object
                Dim obj = JObject.Load(reader)

                InjectArrayElements(obj)

                ' The base converter reads from the changed tree; Read moves the new reader onto
                ' its first token, the position the base converter expects.
                reader = obj.CreateReader()
                reader.Read()

                Return MyBase.ReadJson(reader, objectType, existingValue, serializer)
            End Function

            Private Sub InjectArrayElements(token As JToken)
                ' Children are handled first, so nested arrays are wrapped before the arrays that
                ' contain them.
                For Each child In token
                    InjectArrayElements(child)
                Next

                If token.Type = JTokenType.Array Then
                    Dim obj As New JObject From {
                    {"item", token}
                }

                    token.Replace(obj)

                    _arrays.Add(Guid.NewGuid().ToString(), obj.Parent)
                End If
            End Sub
        End Class


        ''' <summary>
        ''' Being a structure, a default instance has status 0 and Result Nothing, so it reports no
        ''' success.
        ''' </summary>
        Friend Structure RestApiResponse
            Private _Result As String
            ''' <summary>
            ''' Gets the resulting Xml.
            ''' </summary>
            ''' <value></value>
            ''' <remarks></remarks>
            Public ReadOnly Property Result As String
                Get
                    Return _Result
                End Get
            End Property

            Private _HttpStatusCode As Integer
            ''' <summary>
            ''' Gets the HTTP Status Code returned by the request.
            ''' </summary>
            ''' <value></value>
            ''' <remarks></remarks>
            Public ReadOnly Property HttpStatusCode As Integer
                Get
                    Return _HttpStatusCode
                End Get
            End Property

            Public ReadOnly Property IsSuccessStatusCode As Boolean
                Get
                    ' Success is any status from 200 to 299 inclusive.
                    Return HttpStatusCode >= 200 AndAlso HttpStatusCode <= 299
                End Get
            End Property

            ''' <summary>
            ''' Creates an instance of <see cref="RestApiResponse"/>.
            ''' </summary>
            ''' <param name="status">HTTP Status Code.</param>
            ''' <param name="result">result xml.</param>
            ''' <remarks></remarks>
            Public Sub New(status As Integer, result As String)
                _HttpStatusCode = status
                _Result = result
            End Sub
        End Structure

        ''' <summary>
        ''' One extra array found in a response: its key, its XML with the root renamed, and a
        ''' format that can be set after creation.
        ''' </summary>
        Private Class RestApiAdditionalAttachements
            Private _Key As String
            Private _XML As String
            Private _format As String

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

            Public Sub New(key As String, xml As String, format As String)
                _Key = key
                _XML = xml
                Me.Format = format
            End Sub
        End Class

        ''' <summary>
        ''' Resolves dynamic fields in the URL, the content, and the parameter and header values,
        ''' and copies each value into TestValue. When the result is read back with
        ''' ParsePreparedConfig and run without a context, the ParamInfo overload of ReadValue then
        ''' picks up those resolved values.
        ''' </summary>
        Friend Function PrepareConfig(config As RestApi, context As ItemParametro) As String
            If config Is Nothing Then Throw New ArgumentNullException("config")
            If context Is Nothing Then Throw New ArgumentNullException("context")

            Dim obj = config.Clone()
            obj.Url = ReadValue(obj.Url, context)
            obj.Content = ReadValue(obj.Content, context)
            If obj.Parameters?.Any = True Then
                For Each para In obj.Parameters
                    para.Value = ReadValue(para.Value, context)
                    para.TestValue = para.Value
                Next
            End If
            If obj.Headers?.Any = True Then
                For Each para In obj.Headers
                    para.Value = ReadValue(para.Value, context)
                    para.TestValue = para.Value
                Next
            End If

            Return JsonConvert.SerializeObject(obj)
        End Function

        ''' <summary>
        ''' Only Nothing is rejected here; the text is otherwise handed straight to Json.NET.
        ''' </summary>
        Friend Function ParsePreparedConfig(prepared As String) As RestApi
            If prepared Is Nothing Then Throw New ArgumentNullException(NameOf(prepared))

            Return JsonConvert.DeserializeObject(Of RestApi)(prepared)
        End Function

        ''' <summary>
        ''' Uses Value during a real run and TestValue when there is no context.
        ''' </summary>
        Private Function ReadValue(item As RestApi.ParamInfo, context As ItemParametro) As String
            Return ReadValue(If(context IsNot Nothing, item.Value, item.TestValue), context)
        End Function

        Private Function ReadValue(value As String, context As ItemParametro) As String
            Dim read As String = Services.Tools.TrataCamposDinamicos(value, context)
            Return read

        End Function

        ''' <summary>
        ''' The renew flag clears anexoArrays first. With fewer than two arrays nothing is added.
        ''' Otherwise the last array found is removed, from the converter's own dictionary too
        ''' because tmp is the same object, and each remaining array becomes an entry.
        ''' </summary>
        Private Sub SanitizeAnexoArrays(arrays As Dictionary(Of String, JToken), rootName As String, Optional renew As Boolean = False)
            If renew = True Then
                anexoArrays = Nothing
            End If
            If Not IsNothing(arrays) AndAlso arrays.Any AndAlso arrays.Count >= 2 Then
                Dim tmp As Dictionary(Of String, JToken) = arrays
                Dim ultimo = arrays.LastOrDefault()
                tmp.Remove(ultimo.Key)
                For Each item In arrays
                    Dim names = String.Empty
                    ' Each kept token is printed as JSON inside a "result" object and converted to
                    ' XML.
                    Dim xml As String = JsonConvert.DeserializeXmlNode("{'result':{" & item.Value.ToString() & "}}").OuterXml
                    Dim parts() As String
                    Dim itemKey As String

                    parts = xml.Split("<"c)
                    names = SetRootName(xml, rootName)

                    ' The key is the name of the first element below "result". For
                    ' "<result><orders><item>1</item></orders></result>", the split on "<" gives
                    ' "orders>" at index 2, which yields the key "orders". Shorter splits get a
                    ' GUID.
                    If Not IsNothing(parts) AndAlso parts.Length > 3 Then
                        itemKey = parts(2).Substring(0, parts(2).Length - 1)
                    Else
                        itemKey = Guid.NewGuid.ToString()
                    End If

                    If IsNothing(anexoArrays) Then anexoArrays = New Dictionary(Of String, RestApiAdditionalAttachements)
                    ' Two arrays with the same key make Add throw; the whole dictionary is then
                    ' dropped, so that run produces no extra attachments.
                    Try
                        anexoArrays.Add(itemKey, New RestApiAdditionalAttachements(itemKey, names, String.Empty))
                    Catch ex As Exception
                        anexoArrays = Nothing
                        Exit Sub
                    End Try
                Next

            End If
        End Sub

        Private Function SetRootName(aux As String, rootname As String) As String
            Dim result As String = String.Empty
            If Not String.IsNullOrWhiteSpace(aux) Then
                ' Puts "_" before tag names that start with a character other than a letter or
                ' underscore, so "<1abc>" becomes "<_1abc>" and the text parses as XML. Blank
                ' input returns an empty string.
                aux = Regex.Replace(aux, "(?i)(</?)([^a-z_/ ?]+)", "$1_$2")

                ' Namespaces are removed before the root is renamed, so the root and its children
                ' come out without namespaces.
                Dim xdoc As XElement = DrataVia.Library.XmlUtils.RemoveAllXmlNamespaces(XElement.Parse(aux))
                xdoc.Name = rootname
                result = xdoc.ToString()
            End If
            Return result
        End Function

        ''' <summary>
        ''' Matches new outputs with existing ones by Value, ignoring case. Matches are updated, new
        ''' ones are created, and existing ones left unmatched are deleted. An empty list therefore
        ''' deletes every existing output. An existing row matches only once, so a repeated Value
        ''' creates another row.
        ''' </summary>
        Friend Sub UpdateActivityOutputsByValue(atv As Atividade, newOutputs As IEnumerable(Of IOutputActivityConfiguration))
            Dim toCreate As New List(Of AtividadeSaida)
            Dim toUpdate As New List(Of AtividadeSaida)
            Dim existing As List(Of AtividadeSaida) = ProcessoSvcs.Atividade.ListSaidas(atv.Id)?.ToList()
            If newOutputs.Any() Then
                For Each output In newOutputs
                    Dim saida As AtividadeSaida = If(existing IsNot Nothing, existing.FirstOrDefault(Function(s) If(output.Value, String.Empty).Equals(s.Valor, StringComparison.InvariantCultureIgnoreCase)), Nothing)
                    If saida IsNot Nothing Then
                        existing.Remove(saida)
                        saida.Titulo = output.Title
                        saida.Valor = output.Value
                        toUpdate.Add(saida)
                    Else
                        toCreate.Add(New AtividadeSaida() With {
                            .Atividade = atv,
                            .Titulo = output.Title,
                            .Valor = output.Value
                        })
                    End If
                Next
            End If

            ' Creates run first, then updates, then deletes, and each new row gets the id returned
            ' by CreateSaida.
            For Each created In toCreate
                created.Id = ProcessoSvcs.Atividade.CreateSaida(created)
            Next

            For Each updated In toUpdate
                ProcessoSvcs.Atividade.UpdateSaida(updated)
            Next

            If existing IsNot Nothing AndAlso existing.Any() Then
                For Each removed In existing
                    ProcessoSvcs.Atividade.DeleteSaida(removed.Id)
                Next
            End If
        End Sub
    End Module
End Namespace
