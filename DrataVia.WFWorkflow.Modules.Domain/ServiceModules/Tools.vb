' Converts and persists the configuration of workflow activities that call SOAP or REST services,
' and turns service responses into XML attachments. A stored configuration is UTF-8 JSON encoded
' as Base64 under a per-kind key in the activity's settings; when that key is empty, the getters
' build a configuration from the records read through WebServiceCompatibility or
' RestApiCompatibility. Saving writes that key, then UpdateActivityExits aligns the activity's
' exits with the success exit and the configured error outputs, and only then is the activity
' updated. At run time SaveAttachment stores the response through GetReturnXMLContent, while
' GetAttachmentFormat derives an attachment field layout from a test response using GetConfigNode,
' GetFullName and FormatFieldName.
Imports System.Net.Http
Imports DrataVia.WFWorkflow.Modules.Objects.ServiceModules
Imports DrataVia.Library.Services
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Services
Imports AtividadeConfig = DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade
Imports Nodo = DrataVia.WFWorkflow.Services.Processo.Configuration.Node
Imports Newtonsoft.Json
Imports System
Imports Newtonsoft.Json.Linq
Imports DrataVia.Objects.ServiceModules
Imports DrataVia.WFWorkflow.Modules.Objects
Imports DrataVia.WFWorkflow.Modules.Objects.ActionModules
Imports System.Xml
Imports DrataVia.Library
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml.Linq
Imports DrataVia.DataMapper
Imports System.Web
Imports System.IO
Imports DrataVia.Globalization
Imports DrataVia.WFWorkflow.Modules.Domain.ActionModules
Imports DrataVia.AccessManagement
Imports DrataVia.AccessManagement.AdvancedManagement
Imports DrataVia.WFWorkflow.Services.ItemProcesso
Imports DrataVia.WFWorkflow.Services.ItemWorkflow

Namespace ServiceModules
    Public Module Tools
        ''' <summary>
        ''' Shape of the JSON kept under the "wsOutputsConfig" setting; only its error outputs are
        ''' read when building a SOAP configuration.
        ''' </summary>
        Private Structure SoapErrorOutputSettings
            Public Property ErrorOutputs As IList(Of Global.DrataVia.Objects.ServiceExeptionOutputConfiguration)
            Public Property AttachErrorResponse As Boolean
        End Structure

        ''' <summary>
        ''' Setting key holding the Base64 JSON of a SOAPServiceConfig; read by GetSOAPConfig and
        ''' written by SaveSOAPConfig.
        ''' </summary>
        Private Const SOAPConfigTAG As String = "SOAPServiceConfig"
        ''' <summary>
        ''' Setting key holding the Base64 JSON of a RESTServiceConfig; read by GetRESTConfig and
        ''' written by UpdateRESTConfig and SaveRESTConfig.
        ''' </summary>
        Private Const RESTConfigTAG As String = "RESTServiceConfig"

        ''' <summary>
        ''' Builds a SOAPServiceConfig from a WebService record plus settings read from the
        ''' activity. The identifier embeds the activity id, so activity 42 gets
        ''' "LORVAVEX_SOAP_ATV_42".
        ''' </summary>
        Public Function GetSOAPServiceConfig(activityId As Integer, dbValue As Objects.WebService) As SOAPServiceConfig
            Dim ServiceCfg As New SOAPServiceConfig() With {
                .ActivityId = activityId,
                .AttAlias = dbValue.AliasAnexo,
                .ExportXml = dbValue.ExportXml,
                .SOAPCfg = New SOAPConfiguration() With {
                    .Identifier = $"LORVAVEX_SOAP_ATV_{activityId}",
                    .Description = "Workflow SOAP Service",
                    .Title = "SOAP Execution",
                    .Endpoint = dbValue.Url,
                    .MethodName = dbValue.MethodName,
                    .UserAgent = dbValue.UserAgent,
                    .XMLLevel = dbValue.NivelXml
                    }
                }
            With ServiceCfg.SOAPCfg
                Dim activityInfo As Atividade = AtividadeConfig.GetInfo(activityId)
                ' Authentication defaults to None when the setting is absent; a username and
                ' password are read only for the Credentials type.
                .AuthenticationType = activityInfo.LeConfiguracao("wsAuthenticationType", ServiceAuthenticationType.None)
                If .AuthenticationType = ServiceAuthenticationType.Credentials Then
                    Dim username As String = activityInfo.LeConfiguracao("wsUsername", "")
                    Dim password As String = activityInfo.LeConfiguracao("wsPassword", "")
                    .SetCredentials(username, password)
                End If

                ' Parameters is left unset when the record has none, rather than set to an empty
                ' list.
                If dbValue.Params?.Any = True Then
                    Dim params As New List(Of ServiceParameter)
                    For Each legacyParam In dbValue.Params
                        params.Add(
                                New ServiceParameter() With {
                                    .IsRequired = False,
                                    .ParameterName = legacyParam.ParamName,
                                    .ParameterValue = legacyParam.ParamValue,
                                    .ParameterType = GetTypeByName(legacyParam.ParamType),
                                    .TestValue = legacyParam.ParamTestValue
                                    }
                                )
                    Next
                    .Parameters = params
                End If

                ' ErrorOutputs is assigned only when this setting holds text; if the JSON has no
                ' error outputs, an empty list is still assigned.
                Dim rawSoapOrSettings As String = activityInfo.LeConfiguracao("wsOutputsConfig", String.Empty)
                If Not String.IsNullOrWhiteSpace(rawSoapOrSettings) Then
                    Dim oldSettings As SoapErrorOutputSettings = JsonConvert.DeserializeObject(Of SoapErrorOutputSettings)(rawSoapOrSettings)
                    Dim newErrorOutputs As New List(Of ServiceExceptionConfig)
                    If oldSettings.ErrorOutputs?.Any = True Then
                        For Each eo In oldSettings.ErrorOutputs
                            ' Only the title and the status-code range are carried over.
                            newErrorOutputs.Add(
                                    New ServiceExceptionConfig() With {
                                        .Title = eo.Title,
                                        .InitialStatusCode = eo.InitialStatusCode,
                                        .FinalStatusCode = eo.FinalStatusCode
                                        }
                                    )
                        Next
                    End If

                    ServiceCfg.ErrorOutputs = newErrorOutputs
                End If
            End With

            Return ServiceCfg
        End Function

        ''' <summary>
        ''' Parses a parameter string by assigning it to a WebService and reading back its parsed
        ''' Params, keyed by parameter name. Dictionary.Add throws if two parameters share a name.
        ''' </summary>
        Public Function GetOldParamValues(pValues As String) As Dictionary(Of String, String)
            Dim oldWs As New Objects.WebService() With {
                .Parameters = pValues
                }
            Dim results As New Dictionary(Of String, String)
            For Each p As WebServiceConfig In oldWs.Params
                results.Add(p.ParamName, p.ParamValue)
            Next
            Return results
        End Function

        ''' <summary>
        ''' Returns the stored SOAP configuration, or on first access builds one from the WebService
        ''' record and saves it, so later calls take the stored path. Returns Nothing when neither a
        ''' stored value nor a record exists.
        ''' </summary>
        Public Function GetSOAPConfig(activityInfo As Atividade) As SOAPServiceConfig
            Dim currentCfg As String = activityInfo.LeConfiguracao(SOAPConfigTAG, String.Empty)

            If String.IsNullOrWhiteSpace(currentCfg) Then
                Dim oldCfg As SOAPServiceConfig = GetSOAPServiceConfig(activityInfo.Id)
                If oldCfg IsNot Nothing Then
                    SaveSOAPConfig(activityInfo, oldCfg)
                End If

                Return oldCfg
            End If

            ' Decoding reverses SaveSOAPConfig: Base64 to bytes, UTF-8 to JSON, JSON to object.
            Return JsonConvert.DeserializeObject(Of SOAPServiceConfig)(Encoding.UTF8.GetString(Convert.FromBase64String(currentCfg)))
        End Function

        ''' <summary>
        ''' Replaces the activity's settings with the serialized configuration, syncs the exits with
        ''' the error outputs, then persists the activity. The exits are synced before Update so
        ''' both changes reach storage in the same save.
        ''' </summary>
        Public Sub SaveSOAPConfig(activityInfo As Atividade, SOAPConfig As SOAPServiceConfig)
            activityInfo.ClearConfig()
            Dim serializedCfg As String = JsonConvert.SerializeObject(SOAPConfig)
            activityInfo.GravaConfiguracao(SOAPConfigTAG, Convert.ToBase64String(Encoding.UTF8.GetBytes(serializedCfg)))
            UpdateActivityExits(activityInfo, SOAPConfig.ErrorOutputs)
            AtividadeConfig.Update(activityInfo)
        End Sub

        ''' <summary>
        ''' Resolves a type name by searching the loaded assemblies in reverse order, so a match in
        ''' a later-loaded assembly wins. Assembly.GetType needs a namespace-qualified name; an
        ''' unknown name, or a null name whose ArgumentNullException is caught, yields String.
        ''' </summary>
        Public Function GetTypeByName(name As String) As Type
            Try
                For Each assemb As Reflection.Assembly In AppDomain.CurrentDomain.GetAssemblies.Reverse()
                    Dim foundType As Type = assemb.GetType(name)
                    If foundType IsNot Nothing Then
                        Return foundType
                    End If
                Next
                Return GetType(String)
            Catch ex As Exception
                Return GetType(String)
            End Try
        End Function

        ''' <summary>
        ''' Reads the WebService record for the activity and converts it; returns Nothing when there
        ''' is no record, which GetSOAPConfig relies on to skip saving.
        ''' </summary>
        Private Function GetSOAPServiceConfig(activityId As Integer) As SOAPServiceConfig
            Dim dbValue As Objects.WebService = WebServiceCompatibility.GetInfo(activityId)
            If dbValue Is Nothing Then
                Return Nothing
            End If

            Return GetSOAPServiceConfig(activityId, dbValue)
        End Function

        ''' <summary>
        ''' Makes the activity's exits match one success exit plus one exit per error output,
        ''' matched by exit value. Activities with PartId of zero or less are left untouched.
        ''' </summary>
        Private Sub UpdateActivityExits(activityInfo As Atividade, errorOutputs As IList(Of ServiceExceptionConfig))
            If activityInfo.PartId > 0 Then
                ' The success exit's title joins the localized "success" text with the activity
                ' name and id; its value is empty.
                Dim expectedExits As New Dictionary(Of String, String) From {
                            {
                             $"{MngGlossary.GetText("success")} - {activityInfo.Nome} [{activityInfo.Id}]", String.Empty
                             }
                        }
                If errorOutputs?.Any = True Then
                    For Each o In errorOutputs
                        ' Dictionary.Add throws if an error output repeats a title, including the
                        ' success title.
                        expectedExits.Add(o.Title, o.Value)
                    Next
                End If

                Dim missingExits As New List(Of AtividadeSaida)
                Dim SurpluesExits As New List(Of AtividadeSaida)
                ' currentExits shrinks as exits are matched; whatever it still holds at the end is
                ' deleted.
                Dim currentExits As List(Of AtividadeSaida) = AtividadeConfig.ListSaidas(activityInfo.Id)?.ToList

                If expectedExits.Any Then
                    For Each currentExpectation In expectedExits
                        ' Values are compared case-insensitively, and a null expected value counts
                        ' as empty. An existing exit with a null value never matches, because
                        ' String.Equals returns False for Nothing.
                        Dim item As AtividadeSaida = currentExits?.FirstOrDefault(Function(f) If(currentExpectation.Value, String.Empty).Equals(f.Valor, StringComparison.InvariantCultureIgnoreCase))
                        If item IsNot Nothing Then
                            ' Removing the match stops one existing exit from satisfying two
                            ' expectations; a second expectation with the same value therefore
                            ' gets a new exit.
                            currentExits.Remove(item)
                            item.Titulo = currentExpectation.Key
                            item.Valor = currentExpectation.Value
                            ' Matched exits keep their id and get the expected title and value.
                            ' Example: existing values "", "E1", "E9" and expected "", "E1", "E2"
                            ' update two exits, create "E2" and delete "E9".
                            SurpluesExits.Add(item)
                        Else
                            missingExits.Add(
                                        New AtividadeSaida() With {
                                            .Atividade = activityInfo,
                                            .Titulo = currentExpectation.Key,
                                            .Valor = currentExpectation.Value
                                            }
                                        )
                        End If
                    Next
                End If

                For Each missing In missingExits
                    ' The id returned by CreateSaida is stored back on the new exit.
                    missing.Id = AtividadeConfig.CreateSaida(missing)
                Next

                For Each surplus In SurpluesExits
                    AtividadeConfig.UpdateSaida(surplus)
                Next

                If currentExits?.Any = True Then
                    For Each remove As AtividadeSaida In currentExits
                        AtividadeConfig.DeleteSaida(remove.Id)
                    Next
                End If
            End If
        End Sub

        ''' <summary>
        ''' Maps a RestApi object into a RESTServiceConfig. Authentication is always None,
        ''' parameters and headers are typed as String, and the activity id comes from the argument.
        ''' A null oldCfg throws when its first property is read.
        ''' </summary>
        Private Function ToRESTConfig(oldCfg As RestApi, activityId As Integer) As RESTServiceConfig
            Dim newConfig As New RESTServiceConfig() With {
                .AttachErrorResponse = oldCfg.AttachErrorResponse,
                .ActivityId = activityId,
                .AttachmentAlias = oldCfg.AttachmentAlias,
                .RESTCfg = New RESTConfiguration() With {
                                        .AcceptedReturnFormat = oldCfg.Accept,
                                        .AuthenticationType = ServiceAuthenticationType.None,
                                        .Content = oldCfg.Content,
                                        .ContentType = oldCfg.ContentType,
                                        .Description = oldCfg.Description,
                                        .Endpoint = oldCfg.Url,
                                        .Identifier = oldCfg.Name,
                                        .Method = oldCfg.Method,
                                        .Title = oldCfg.Name
                                        }
                }

            If oldCfg.Parameters?.Any = True Then
                Dim params As New List(Of ServiceParameter)
                For Each p In oldCfg.Parameters
                    params.Add(
                            New ServiceParameter() With {
                                .ParameterName = p.Key,
                                .ParameterValue = p.Value,
                                .TestValue = p.TestValue,
                                .IsRequired = False,
                                .ParameterType = GetType(String)
                                }
                            )
                Next
                newConfig.RESTCfg.Parameters = params
            End If

            If oldCfg.Headers?.Any = True Then
                Dim params As New List(Of ServiceParameter)
                For Each p In oldCfg.Headers
                    params.Add(
                            New ServiceParameter() With {
                                .ParameterName = p.Key,
                                .ParameterValue = p.Value,
                                .TestValue = p.TestValue,
                                .IsRequired = False,
                                .ParameterType = GetType(String)
                                }
                            )
                Next
                newConfig.RESTCfg.Headers = params
            End If

            If oldCfg.ErrorOutputs?.Any = True Then
                Dim newErrorOutputs As New List(Of ServiceExceptionConfig)
                For Each o In oldCfg.ErrorOutputs
                    newErrorOutputs.Add(
                            New ServiceExceptionConfig() With {
                                .InitialStatusCode = o.InitialStatusCode,
                                .FinalStatusCode = o.FinalStatusCode,
                                .Title = o.Value
                                }
                            )
                Next
                newConfig.ErrorOutputs = newErrorOutputs
            End If

            Return newConfig
        End Function

        ''' <summary>
        ''' Returns the stored REST configuration, or otherwise converts the one read by
        ''' RestApiCompatibility without saving it, unlike GetSOAPConfig.
        ''' </summary>
        Public Function GetRESTConfig(activityId As Integer) As RESTServiceConfig
            Dim activityInfo As Atividade = AtividadeConfig.GetInfo(activityId)
            Dim oldCfg As String = activityInfo.LeConfiguracao(RESTConfigTAG, String.Empty)

            If String.IsNullOrWhiteSpace(oldCfg) Then
                Return ToRESTConfig(RestApiCompatibility.ReadConfig(activityInfo.Id), activityId)
            End If

            Return JsonConvert.DeserializeObject(Of RESTServiceConfig)(Encoding.UTF8.GetString(Convert.FromBase64String(oldCfg)))
        End Function

        ''' <summary>
        ''' Rewrites only the stored configuration; attachments, exits and the node are left as they
        ''' are, unlike SaveRESTConfig.
        ''' </summary>
        Public Sub UpdateRESTConfig(RESTConfig As RESTServiceConfig)
            Dim activityInfo As Atividade = AtividadeConfig.GetInfo(RESTConfig.ActivityId)
            activityInfo.ClearConfig()
            Dim serializedCfg As String = JsonConvert.SerializeObject(RESTConfig)
            activityInfo.GravaConfiguracao(RESTConfigTAG, Convert.ToBase64String(Encoding.UTF8.GetBytes(serializedCfg)))
            AtividadeConfig.Update(activityInfo)
        End Sub

        ''' <summary>
        ''' Persists a REST configuration with its side effects: the activity name, the attachments,
        ''' the exits and the node. testReturn must not be null whenever AcceptedReturnFormat is
        ''' set.
        ''' </summary>
        Public Sub SaveRESTConfig(RESTConfig As RESTServiceConfig, testReturn As ServiceReturn)
            Dim activityInfo As Atividade = AtividadeConfig.GetInfo(RESTConfig.ActivityId)
            activityInfo.ClearConfig()
            ' The REST title becomes the activity name, which then feeds the success exit title
            ' and the node title.
            activityInfo.Nome = RESTConfig.RESTCfg.Title
            ' The default alias is set on the passed object before serializing, so the stored JSON
            ' includes it; activity 7 gets "REST_7".
            If String.IsNullOrWhiteSpace(RESTConfig.AttachmentAlias) Then
                RESTConfig.AttachmentAlias = $"REST_{RESTConfig.ActivityId}"
            End If
            Dim serializedCfg As String = JsonConvert.SerializeObject(RESTConfig)
            activityInfo.GravaConfiguracao(RESTConfigTAG, Convert.ToBase64String(Encoding.UTF8.GetBytes(serializedCfg)))
            Dim newAttachments As New List(Of AtividadeAnexo)
            ' A success attachment is declared only when a return format is accepted and the test
            ' call returned content, because its field layout comes from that test response.
            If Not String.IsNullOrWhiteSpace(RESTConfig.RESTCfg.AcceptedReturnFormat) AndAlso Not String.IsNullOrWhiteSpace(testReturn.ReturnContent) Then
                Dim attachment As New AtividadeAnexo() With {
                    .Atividade = activityInfo,
                    .Nome = RESTConfig.AttachmentAlias,
                    .AliasAnexo = RESTConfig.AttachmentAlias,
                    .FormatoAnexo = GetAttachmentFormat(testReturn, SanitizeElementName(RESTConfig.AttachmentAlias)),
                    .TipoAnexo = Constantes.TipoAnexo.Gerado
                }
                newAttachments.Add(attachment)
            End If
            If RESTConfig.AttachErrorResponse Then
                Dim erroAttAlias As String = _ModulesHelper.GenerateErrorAttachmentAlias(RESTConfig.AttachmentAlias)
                Dim Attachment As New AtividadeAnexo() With {
                    .Atividade = activityInfo,
                    .Nome = $"{activityInfo.Nome}_error",
                    .AliasAnexo = erroAttAlias,
                    .FormatoAnexo = _ModulesHelper.GenerateErrorAttachmentFormat(erroAttAlias),
                    .TipoAnexo = Constantes.TipoAnexo.Gerado
                }
                newAttachments.Add(Attachment)
            End If
            ' Existing attachments are replaced only when at least one new one was built;
            ' otherwise Anexos is left unchanged.
            If newAttachments.Any Then
                activityInfo.Anexos = newAttachments
            End If

            UpdateActivityExits(activityInfo, RESTConfig.ErrorOutputs)

            AtividadeConfig.Update(activityInfo)

            Dim objNode As Node = Nodo.GetInfo(activityInfo.PartId)

            ' The node is updated only when it is the one whose ActivityId points at this
            ' activity.
            If objNode IsNot Nothing AndAlso activityInfo.Id = objNode.ActivityId Then
                objNode.Title = activityInfo.Nome
                ' A null description keeps the node's current one, while an empty string replaces
                ' it.
                objNode.Description = If(RESTConfig.RESTCfg.Description, objNode.Description)
                _ModulesHelper.ComputeHash(serializedCfg)
                objNode.IsConfigured = True

                Nodo.Update(objNode)
            End If
        End Sub

        ''' <summary>
        ''' Converts a response to XML whose root is the sanitized rootName. Returns Nothing for
        ''' empty content, and an empty string for formats other than XML and JSON. Any mapping
        ''' error is rethrown with the format, root name and raw content.
        ''' </summary>
        Public Function GetReturnXMLContent(execReturn As ServiceReturn, rootName As String) As String
            If String.IsNullOrWhiteSpace(execReturn.ReturnContent) Then
                Return Nothing
            End If

            Dim results As String = String.Empty
            Try
                Dim xmlResult As String = String.Empty
                If execReturn.ReturnFormat = ServiceReturn.ReturnType.XML Then
                    xmlResult = execReturn.ReturnContent
                ElseIf execReturn.ReturnFormat = ServiceReturn.ReturnType.JSON Then
                    Dim aux As String = execReturn.ReturnContent
                    Dim jsonResult As String
                    ' Content that already starts with an "item" property is only wrapped in
                    ' "result". Any other content is placed under result/item, so a top-level
                    ' array "[1,2]" becomes <result><item>1</item><item>2</item></result>.
                    If aux.StartsWith("{""item"":") OrElse aux.StartsWith("{item:") Then
                        jsonResult = "{'result':" & execReturn.ReturnContent & "}"
                    Else
                        jsonResult = "{'result':{item:" & execReturn.ReturnContent & "}}"
                    End If
                    xmlResult = JsonConvert.DeserializeXmlNode(jsonResult).OuterXml
                End If

                results = SetRootName(xmlResult, SanitizeElementName(rootName))
            Catch ex As Exception
                Throw New ApplicationException($"Error mapping API result format: ContentType = '{execReturn.ReturnFormat}' RootName = '{If(rootName, String.Empty)}' Result = {If(execReturn.ReturnContent, String.Empty)}", ex)
            End Try

            Return results
        End Function

        ''' <summary>
        ''' Turns a JSON RestApi definition into a REST configuration for the given activity; null
        ''' input throws ArgumentNullException.
        ''' </summary>
        Public Function ParsePreparedConfig(prepared As String, activityId As Integer) As RESTServiceConfig
            If prepared Is Nothing Then
                Throw New ArgumentNullException(NameOf(prepared))
            End If

            Return ToRESTConfig(JsonConvert.DeserializeObject(Of RestApi)(prepared), activityId)
        End Function

        ''' <summary>
        ''' Creates the run-time attachment for a REST call result. A success with an accepted
        ''' return format stores the XML response and throws if the content is empty. A failure with
        ''' AttachErrorResponse and non-empty content stores an error attachment; any other case
        ''' stores nothing.
        ''' </summary>
        Public Sub SaveAttachment(itemParams As Execucao.ItemParametro, config As RESTServiceConfig, execReturn As ServiceReturn)
            ' The attachment user id is 0 when no user is signed in.
            Dim currentUser As Integer = If(UserInfoManager.CurrentUser Is Nothing, 0, UserInfoManager.CurrentUser.Id)
            Dim activityInfo As Atividade = AtividadeConfig.GetInfo(itemParams.AtividadeId)

            If execReturn.IsSuccessStatusCode AndAlso Not String.IsNullOrWhiteSpace(config.RESTCfg.AcceptedReturnFormat) Then
                If Not String.IsNullOrWhiteSpace(execReturn.ReturnContent) Then
                    Dim attName As String = $"RESTAPI {activityInfo.Nome} [{itemParams.AtividadeId}]"
                    ' A non-zero subprocess id is added to the name, so activity 12 in subprocess
                    ' 3 gives "RESTAPI Name [12/3]".
                    If itemParams.SubProcessId <> 0 Then
                        attName = $"RESTAPI {activityInfo.Nome} [{itemParams.AtividadeId}/{itemParams.SubProcessId}]"
                    End If
                    Dim attachment As New AnexoItem() With {
                        .AliasAtiv = config.AttachmentAlias,
                        .AtividadeId = itemParams.AtividadeId,
                        .Ativo = True,
                        .Content = GetReturnXMLContent(execReturn, config.AttachmentAlias),
                        .Descricao = $"RESTAPI Execution result: {activityInfo.Nome}",
                        .Inclusao = Now,
                        .Item = itemParams.ItemProcesso.Item,
                        .ListaAcesso = String.Empty,
                        .Modulo = "REST API",
                        .Nome = attName,
                        .NomeArquivo = String.Empty,
                        .ProcessoId = itemParams.ItemProcesso.ProcessoId,
                        .TipoAnexo = Constantes.TipoAnexo.Gerado,
                        .UserId = currentUser,
                        .SubProcessId = Services.ItemProcesso.SubProcess.GetSubProcessId(itemParams),
                        .EtapaId = itemParams.StepId
                        }
                    Anexo.Create(attachment)
                Else
                    Throw New ApplicationException($"The requested RestApi did not return data or was not in a supported format for ActivityId {itemParams.AtividadeId}")
                End If
            ElseIf config.AttachErrorResponse AndAlso Not execReturn.IsSuccessStatusCode AndAlso Not String.IsNullOrWhiteSpace(execReturn.ReturnContent) Then
                Dim attAlias As String = _ModulesHelper.GenerateErrorAttachmentAlias(config.AttachmentAlias)
                Dim attachment As New AnexoItem() With {
                    .AliasAtiv = attAlias,
                    .AtividadeId = itemParams.AtividadeId,
                    .Ativo = True,
                    .Content = _ModulesHelper.GenerateErrorAttachmentContent(attAlias, execReturn.HttpStatusCode, execReturn.ReturnContent),
                    .Descricao = $"Resposta de erro na execução de RestApi: {activityInfo.Nome}",
                    .Inclusao = Now,
                    .Item = itemParams.ItemProcesso.Item,
                    .ListaAcesso = String.Empty,
                    .Modulo = "REST API",
                    .Nome = "API Error Response",
                    .NomeArquivo = String.Empty,
                    .ProcessoId = itemParams.ItemProcesso.ProcessoId,
                    .TipoAnexo = Constantes.TipoAnexo.Gerado,
                    .UserId = currentUser,
                    .SubProcessId = Services.ItemProcesso.SubProcess.GetSubProcessId(itemParams),
                    .EtapaId = itemParams.StepId
                    }
                Anexo.Create(attachment)
            End If
        End Sub

        ''' <summary>
        ''' Builds the attachment field layout from a test response. Each element or text node in
        ''' the response becomes one field per distinct path, and the result is the serialized XML
        ''' with the alias as its root. Any failure yields an empty string.
        ''' </summary>
        Private Function GetAttachmentFormat(testReturn As ServiceReturn, attAlias As String) As String
            Dim xReturn As String = String.Empty
            Dim added As New List(Of String)

            If Not String.IsNullOrWhiteSpace(testReturn.ReturnContent) Then
                Try
                    Dim returnedContent As XElement = XElement.Parse(GetReturnXMLContent(testReturn, attAlias))
                    ' Renaming the root to the alias makes every derived path start with the
                    ' alias, which FormatFieldName later strips.
                    returnedContent.Name = attAlias

                    Dim xExportData As New XElement(attAlias)

                    For Each node In (From n In returnedContent.DescendantNodes Where n.NodeType = XmlNodeType.Element OrElse n.NodeType = XmlNodeType.Text Select n).ToArray
                        For Each xLine In GetConfigNode(node)
                            ' De-duplication uses the lower-cased raw path name, so repeated array
                            ' items or case variants yield one field and the first occurrence
                            ' wins.
                            If xLine IsNot Nothing AndAlso Not added.Contains(xLine.Name.LocalName.ToLowerInvariant) Then
                                added.Add(xLine.Name.LocalName.ToLowerInvariant)
                                xLine.Name = FormatFieldName(xLine.Name, attAlias)
                                xExportData.Add(xLine)
                            End If
                        Next
                    Next

                    xReturn = xExportData.ToString
                Catch ex As Exception

                End Try
            End If

            Return xReturn
        End Function

        ''' <summary>
        ''' Strips the "alias__" prefix, splits on "__" via a one-character separator, joins the
        ''' parts with "_", and capitalizes parts longer than two characters. Example with alias
        ''' "REST_5": "REST_5__result__item__id" becomes "Result_Item_id", because "id" keeps its
        ''' case. The prefix match is case-sensitive.
        ''' </summary>
        Private Function FormatFieldName(baseName As XName, attAlias As String) As XName
            Dim sName As String = baseName.LocalName.Replace($"{attAlias}__", String.Empty).Replace("__", "þ")
            Dim splitted As String() = sName.Split("þ"c)
            sName = String.Empty
            For Each part In splitted
                If Not String.IsNullOrWhiteSpace(sName) Then
                    sName = $"{sName}_"
                End If
                If part.Length > 2 Then
                    sName = $"{sName}{part.Substring(0, 1).ToUpper}{part.Substring(1).ToLower}"
                Else
                    sName = $"{sName}{part}"
                End If
            Next
            Return sName
        End Function

        ''' <summary>
        ''' Removes accents, then turns each run of characters other than ASCII letters and digits
        ''' into a single underscore, so "Order Total-2" becomes "Order_Total_2"; a null name gives
        ''' an empty string.
        ''' </summary>
        Private Function SanitizeElementName(name As String) As String
            Return Regex.Replace(Library.Text.RemoveAccents(If(name, String.Empty)), "(?is)[^a-z0-9]+", "_")
        End Function

        ''' <summary>
        ''' Parses XML, drops all namespaces and renames the root; blank input returns an empty
        ''' string.
        ''' </summary>
        Private Function SetRootName(aux As String, rootname As String) As String
            Dim results As String = String.Empty

            If Not String.IsNullOrWhiteSpace(aux) Then
                ' Adds an underscore after "<" or "</" when the tag name starts with a character
                ' other than a letter, underscore, slash, space or question mark, so "<1st>"
                ' becomes "<_1st>" and XElement.Parse can accept it.
                aux = Regex.Replace(aux, "(?i)(</?)([^a-z_/ ?]+)", "$1_$2")

                Dim xData As XElement = Library.XmlUtils.RemoveAllXmlNamespaces(XElement.Parse(aux))
                xData.Name = rootname
                results = xData.ToString()
            End If

            Return results
        End Function

        Public Function GetConfigNode(node As XNode) As IEnumerable(Of XElement)
            Dim results As New List(Of XElement)

            If node Is Nothing OrElse (node.NodeType <> XmlNodeType.Text AndAlso node.NodeType <> Xml.XmlNodeType.Element) Then
                Return results
            End If

            Dim nodeValue As String = String.Empty
            Dim nodeType As String = "A"
            Dim nodeFullName As String = GetFullName(node)
            Dim nodeName As String = String.Empty

            If node.NodeType = Xml.XmlNodeType.Text Then
                Dim textNode As XText = TryCast(node, XText)

                If textNode IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(textNode.Value) Then
                    nodeValue = textNode.Value
                End If

                nodeName = Regex.Replace(nodeFullName, "/@{0,1}", "__")

                ' Text values are typed numeric only when the AutoFormatReturn setting is on;
                ' attribute values below are checked for numbers regardless of that setting.
                If Library.Settings.GetSetting(Of Boolean)("Lorvavex.Code.AutoFormatReturn", False) AndAlso Not String.IsNullOrWhiteSpace(nodeValue) AndAlso IsNumeric(nodeValue) Then
                    nodeType = "N"
                End If

                results.Add(New XElement(nodeName, New XAttribute("type", nodeType), New XAttribute("pkey", "0"), New XAttribute("sourcepath", nodeFullName)))
            ElseIf node.NodeType = Xml.XmlNodeType.Element Then
                Dim elementNode As XElement = TryCast(node, XElement)

                For Each att As XAttribute In elementNode.Attributes
                    nodeFullName = GetFullName(node) & "/@" & att.Name.LocalName
                    nodeValue = att.Value
                    nodeName = Regex.Replace(nodeFullName, "/@{0,1}", "__")
                    nodeType = "A"

                    If Not String.IsNullOrWhiteSpace(nodeValue) AndAlso IsNumeric(nodeValue) Then
                        nodeType = "N"
                    End If

                    results.Add(New XElement(nodeName, New XAttribute("type", nodeType), New XAttribute("pkey", "0"), New XAttribute("sourcepath", nodeFullName)))
                Next
            End If

            Return results
        End Function

        ''' <summary>
        ''' Builds the slash-separated path of element names from the root down to the node. A text
        ''' node has no name, so it takes its parent's path: the text inside
        ''' &lt;root&gt;&lt;a&gt;x&lt;/a&gt;&lt;/root&gt; gives "root/a".
        ''' </summary>
        Public Function GetFullName(node As XNode) As String
            Dim aux As String = String.Empty

            If node.NodeType = Xml.XmlNodeType.Element Then
                aux = TryCast(node, XElement).Name.LocalName
            End If

            If node.Parent IsNot Nothing Then
                Dim auxParent As String = GetFullName(node.Parent)

                If String.IsNullOrWhiteSpace(aux) Then
                    aux = auxParent
                Else
                    aux = auxParent & "/" & aux
                End If
            End If

            Return aux
        End Function

        ''' <summary>
        ''' Deep-copies an object by serializing it to JSON with type names embedded and
        ''' deserializing it, so the runtime types of nested objects are restored. Only members
        ''' Json.NET serializes are copied, and the result is converted back to T.
        ''' </summary>
        Public Function Clone(Of T)(baseObj As T) As T
            Dim json As String = JsonConvert.SerializeObject(baseObj, New JsonSerializerSettings() With {.TypeNameHandling = TypeNameHandling.Objects})
            Return JsonConvert.DeserializeObject(json, New JsonSerializerSettings() With {.TypeNameHandling = TypeNameHandling.Objects})
        End Function

    End Module
End Namespace
