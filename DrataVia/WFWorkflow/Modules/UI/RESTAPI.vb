' Runs a workflow activity that calls a configured REST service and turns the HTTP result into the
' activity's outcome. Each activity's REST configuration is loaded through ServiceModules.Tools.
' It is exported as "REST|" plus base64 JSON, and imported by decoding that text and rewriting
' activity ids. Blind execution resolves dynamic fields on a cloned config, calls the service, and
' routes the HTTP status to activity outputs through ErrorOutputs ranges. Due execution is split
' in two: PrepareExec stores a resolved config as "REST|" plus plain JSON, and the second
' ExecMethod overload later parses that text and runs the call.
Imports DrataVia.WFWorkflow.Modules.Objects.ServiceModules
Imports DrataVia.WFWorkflow.Modules.Domain
Imports DrataVia.WFWorkflow.Objects.Execucao
Imports DrataVia.WFWorkflow.Objects.Interfaces
Imports DrataVia.WFWorkflow.Services
Imports System.Text
Imports Newtonsoft.Json
Imports DrataVia.Library.Services
Imports DrataVia.WFWorkflow.Services.Processo
Imports DrataVia.WFWorkflow.Objects

Namespace WFWorkflow.Modules.UI
Public Class RestApi
    Inherits DrataVia.WFWorkflow.Services.UI.LorvavexComponentFactory
    Implements IWFLModule, IWFLBlindExec, IWFLDocumentation, IWFLDueExec

    ''' <summary>
    ''' Reports success without deleting or changing anything.
    ''' </summary>
    Public Function DeleteItem(ByVal AtividadeId As Integer) As Boolean Implements IWFLModule.DeleteItem
        Return True
    End Function

    ''' <summary>
    ''' Turns the stored config into JSON, then UTF-8 bytes, then base64, and adds the "REST|"
    ''' marker that GravaConfig checks for on import.
    ''' </summary>
    Public Function RecuperaConfig(ByVal atividadeId As Integer) As String Implements IWFLModule.RecuperaConfig
        Dim ser = JsonConvert.SerializeObject(ServiceModules.Tools.GetRESTConfig(atividadeId))
        Return "REST|" + Convert.ToBase64String(Encoding.UTF8.GetBytes(ser))
    End Function
    ''' <summary>
    ''' Uses the exported text when it carries the "REST|" marker and otherwise falls back to the
    ''' activity's stored config. Either way ActivityId is overwritten with the target atividadeId,
    ''' so an imported config is attached to the activity being written.
    ''' </summary>
    Public Sub GravaConfig(ByVal importIdentifier As String, ByVal processoId As Integer, ByVal atividadeId As Integer, ByVal configuracao As String, ByVal updateValue As Boolean) Implements IWFLModule.GravaConfig
        Dim ServiceConfig As RESTServiceConfig
        If (configuracao.StartsWith("REST|")) Then
            ' Substring(5) drops the five-character "REST|" marker before base64 decoding.
            Dim configClear = System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(configuracao.Substring(5)))
            ServiceConfig = JsonConvert.DeserializeObject(Of RESTServiceConfig)(configClear)
        Else
            ServiceConfig = ServiceModules.Tools.GetRESTConfig(atividadeId)
        End If
        ServiceConfig.ActivityId = atividadeId
        ' If RESTCfg or Headers is Nothing, the ?. chain yields Nothing and the If treats it as
        ' False. Header values can refer to activity ids, so ReplaceActivityIds rewrites them
        ' using importIdentifier.
        If ServiceConfig.RESTCfg?.Headers?.Any() Then
            For Each parameter In ServiceConfig.RESTCfg.Headers
                parameter.ParameterValue = Services.Processo.Import.ReplaceActivityIds(importIdentifier, parameter.ParameterValue)
            Next
        End If
        ' Parameter values get the same id rewriting as headers.
        If ServiceConfig.RESTCfg?.Parameters?.Any() Then
            For Each parameter In ServiceConfig.RESTCfg.Parameters
                parameter.ParameterValue = Services.Processo.Import.ReplaceActivityIds(importIdentifier, parameter.ParameterValue)
            Next
        End If
        ServiceModules.Tools.UpdateRESTConfig(ServiceConfig)
    End Sub
    Public Sub Initialize(ByVal Item As ItemParametro, ByVal ParamId As Integer) Implements IWFLModule.Initialize

    End Sub
    ''' <summary>
    ''' Reported as non-interactive.
    ''' </summary>
    ReadOnly Property IsInteractive As Boolean Implements IWFLModule.IsInteractive
        Get
            Return False
        End Get
    End Property
    ''' <summary>
    ''' Constant identifier reported through IWFLModule.ModuleGuid.
    ''' </summary>
    ReadOnly Property ModuleGuid() As String Implements IWFLModule.ModuleGuid
        Get
            Return "A89369F6-55F7-4854-B216-79F394BAB6EE"
        End Get
    End Property
    ''' <summary>
    ''' Returns Nothing rather than an empty sequence.
    ''' </summary>
    Function RelatedItems(ByVal atividadeId As Integer) As IEnumerable(Of RelatedItemsInfo) Implements IWFLModule.RelatedItems
        Return Nothing
    End Function

    Public Event ReturnItem As IWFLModule.ReturnItemEventHandler Implements IWFLModule.ReturnItem
    ''' <summary>
    ''' Returns True for any activity id without reading its config.
    ''' </summary>
    Public Function BlindExecute(ByVal AtividadeId As Integer) As Boolean Implements IWFLBlindExec.BlindExecute
        Return True
    End Function

    ''' <summary>
    ''' Returns a description only when a config exists and both Method and Endpoint are non-blank.
    ''' The "deprest" glossary text is formatted with Url as {0} and Method as {1}; otherwise the
    ''' result is an empty string.
    ''' </summary>
    Public Function GetDescription(ByVal itemId As Integer) As String Implements IWFLDocumentation.GetDescription
        Dim config = ServiceModules.Tools.GetRESTConfig(itemId)
        If config IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(config.RESTCfg.Method) AndAlso Not String.IsNullOrWhiteSpace(config.RESTCfg.Endpoint) Then
            Return String.Format(MngGlossary.GetText("deprest"), config.RESTCfg.Url, config.RESTCfg.Method)
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Uses the same "deprest" format as GetDescription but requires Url instead of Endpoint, so
    ''' the list has at most one entry.
    ''' </summary>
    Public Function GetExternalDependencies(itemId As Integer) As System.Collections.Generic.List(Of String) Implements WFWorkflow.Objects.Interfaces.IWFLDocumentation.GetExternalDependencies
        Dim config = ServiceModules.Tools.GetRESTConfig(itemId)
        Dim lst As New List(Of String)
        If config IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(config.RESTCfg.Method) AndAlso Not String.IsNullOrWhiteSpace(config.RESTCfg.Url) Then
            lst.Add(String.Format(MngGlossary.GetText("deprest"), config.RESTCfg.Url, config.RESTCfg.Method))
        End If
        Return lst
    End Function

    Public Function GetComments(itemId As Integer) As String Implements WFWorkflow.Objects.Interfaces.IWFLDocumentation.GetComments
        Return Nothing
    End Function

    Public Function GetInternalDependencies(itemId As Integer) As System.Collections.Generic.List(Of String) Implements WFWorkflow.Objects.Interfaces.IWFLDocumentation.GetInternalDependencies
        Return Nothing
    End Function

    ''' <summary>
    ''' Resolves dynamic fields at preparation time. The result is "REST|" plus plain, non-base64
    ''' JSON, which the IWFLDueExec overload of ExecMethod strips and deserializes. A missing config
    ''' throws here instead of producing a string.
    ''' </summary>
    Public Function PrepareExec(ByRef itemParams As DrataVia.WFWorkflow.Objects.Execucao.ItemParametro) As String Implements IWFLDueExec.PrepareExec
        Dim config As RESTServiceConfig = ServiceModules.Tools.GetRESTConfig(itemParams.AtividadeId)
        If config Is Nothing Then
            Throw New ApplicationException($"RestApi configuration not found for AtividadeId {itemParams.AtividadeId}")
        End If
        Return $"REST|{JsonConvert.SerializeObject(GetExecConfig(config, itemParams))}"
    End Function

    Public Function ExecMethod(ByRef ExecParams As ExecParametros) As DrataVia.WFWorkflow.Objects.Constantes.RetornoAtividade Implements IWFLBlindExec.ExecMethod
        ' config and outputs are declared outside the Try so the Catch can still route through
        ' them. If loading fails before they are assigned, they stay Nothing and the Catch returns
        ' Erro.
        Dim config As RESTServiceConfig = Nothing
        Dim outputs As IEnumerable(Of AtividadeSaida) = Nothing
        Try
            config = GetExecConfig(ServiceModules.Tools.GetRESTConfig(ExecParams.ItemInfo.AtividadeId), ExecParams.ItemInfo)
            outputs = Configuration.Atividade.ListSaidas(ExecParams.ItemInfo.AtividadeId)
            Dim result = ExecItem(config, ExecParams.ItemInfo)
            ' When ErrorOutputs are configured, the HTTP status picks the output. Without them,
            ' only IsSuccessStatusCode decides between Ok and Erro.
            If config?.ErrorOutputs?.Any Then
                Dim availableOutputs = FindOutputsForStatus(result, config, outputs)
                If availableOutputs?.Any Then
                    ' ExecParams is ByRef, so Saidas carries the chosen output ids back to the
                    ' caller.
                    ExecParams.Saidas = New List(Of Integer)(availableOutputs.Select(Function(o) o.Id))
                    Return Constantes.RetornoAtividade.Ok
                Else
                    ' This throw is caught below, so a status with no matching output can still
                    ' reach the exception route.
                    Throw New ApplicationException($"Não foi possível encontrar uma saída para HTTP-STATUS {result.HttpStatusCode} na atividade {ExecParams.ItemInfo.AtividadeId}")
                End If
            Else
                Return If(result.IsSuccessStatusCode, Constantes.RetornoAtividade.Ok, Constantes.RetornoAtividade.Erro)
            End If
        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.Error, $"RestApi.ExecMethod()", ex.ToString, Monitoring.EventCodes.RestApiExecError, Nothing)
            ' An ErrorOutputs entry with InitialStatusCode 0 acts as the exception route. Any
            ' caught exception leads to the output whose Valor matches that entry's Value,
            ' compared ignoring case. A Nothing Value becomes "-", so it matches only an output
            ' whose Valor is "-".
            Dim errEx = config?.ErrorOutputs?.FirstOrDefault(Function(o) o.InitialStatusCode = 0)
            If errEx IsNot Nothing Then
                Dim saida = outputs?.FirstOrDefault(Function(f) If(errEx.Value, "-").Equals(f.Valor, StringComparison.InvariantCultureIgnoreCase))
                If saida IsNot Nothing Then
                    ExecParams.Saidas = New List(Of Integer) From {saida.Id}
                    Return Constantes.RetornoAtividade.Ok
                Else
                    Return Constantes.RetornoAtividade.Erro
                End If
            Else
                Return Constantes.RetornoAtividade.Erro
            End If
        End Try
    End Function

    ''' <summary>
    ''' Only statuses from 100 to 599 are considered; any other code gives an empty list. A success
    ''' picks the first output with a blank Valor. Example: status 404 with an entry ranging 400–599
    ''' whose Value is "Falha" selects the output whose Valor is "falha" in any case.
    ''' </summary>
    Private Function FindOutputsForStatus(ByVal response As ServiceReturn, ByVal config As RESTServiceConfig, ByVal outputs As IEnumerable(Of AtividadeSaida)) As IEnumerable(Of AtividadeSaida)
        Dim result As New List(Of AtividadeSaida)
        If response.HttpStatusCode >= 100 AndAlso response.HttpStatusCode <= 599 Then
            If response.IsSuccessStatusCode Then
                result.Add(outputs.FirstOrDefault(Function(o) String.IsNullOrWhiteSpace(o.Valor)))
            Else
                ' Both range bounds are inclusive, and when ranges overlap the first entry listed
                ' wins.
                Dim errEx = config?.ErrorOutputs?.FirstOrDefault(Function(o) o.InitialStatusCode <= response.HttpStatusCode AndAlso o.FinalStatusCode >= response.HttpStatusCode)
                If errEx IsNot Nothing Then
                    Dim saida = outputs?.FirstOrDefault(Function(f) If(errEx.Value, "-").Equals(f.Valor, StringComparison.InvariantCultureIgnoreCase))
                    If saida IsNot Nothing Then
                        result.Add(saida)
                    End If
                End If
            End If
        End If
        Return result
    End Function

    ''' <summary>
    ''' When ErrorOutputs exist, ThrowErrorOnException is cleared on the passed config, which in
    ''' both ExecMethod paths is not the stored one. The response is passed to SaveAttachment before
    ''' it is returned, whatever its status.
    ''' </summary>
    Private Function ExecItem(ByVal config As RESTServiceConfig, ByVal itemparams As ItemParametro) As ServiceReturn
        If config Is Nothing Then
            Throw New ApplicationException($"RestApi configuration not found for ActivityId {itemparams.AtividadeId}")
        End If
        If config?.ErrorOutputs?.Any Then
            config.RESTCfg.ThrowErrorOnException = False
        End If
        Dim response = New RESTServices(config.RESTCfg).ExecuteService(False)
        ServiceModules.Tools.SaveAttachment(itemparams, config, response)
        Return response
    End Function

    ''' <summary>
    ''' Rebuilds the item context from the three ids and loads SubProcessInfo only when SubProcessId
    ''' is greater than 0. Any failure, including a non-success status, is raised as a monitoring
    ''' event only, because the Sub returns nothing.
    ''' </summary>
    Public Sub ExecMethod(ByVal atividadeId As Integer, ByVal etapaItemId As Integer, ByVal itemProcessoId As Integer,
                          userId As Integer, ByVal executeParams As String) Implements IWFLDueExec.ExecMethod
        Try
            Dim itemInfo As New ItemParametro With {
                .EtapaItem = WFWorkflow.Services.ItemProcesso.EtapaItem.GetInfo(etapaItemId, Nothing),
                .AtividadeId = atividadeId,
                .ItemProcesso = WFWorkflow.Services.ItemProcesso.GetInfo(itemProcessoId)
            }
            If itemInfo.EtapaItem.SubProcessId > 0 Then
                itemInfo.SubProcessInfo = WFWorkflow.Services.ItemProcesso.SubProcess.GetInfo(itemInfo.EtapaItem.SubProcessId)
            End If

            Dim config As RESTServiceConfig
            ' Text with the "REST|" marker comes from PrepareExec. Any other text is handed to
            ' ParsePreparedConfig together with the activity id.
            If (executeParams.StartsWith("REST|")) Then
                ' executeParams is reassigned, so the error message below shows the JSON without
                ' the marker.
                executeParams = executeParams.Substring(5)
                config = JsonConvert.DeserializeObject(Of RESTServiceConfig)(executeParams)
            Else
                config = ServiceModules.Tools.ParsePreparedConfig(executeParams, atividadeId)
            End If
            Dim result = ExecItem(config, itemInfo)
            If Not result.IsSuccessStatusCode Then
                Throw New ApplicationException($"Result Status:{result.HttpStatusCode}, executeParams: {If(executeParams, String.Empty)}, result: {result.ReturnContent}")
            End If
        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.Error, $"[IWFLDueExec] RestApi.ExecMethod()", ex.ToString, Monitoring.EventCodes.RestApiExecError, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Substitution is applied to the object returned by Clone rather than to baseConfig itself.
    ''' Endpoint and Content are always passed through TrataCamposDinamicos, while headers and
    ''' parameters are passed only when their value is non-blank. Url is left as configured.
    ''' </summary>
    Private Function GetExecConfig(ByVal baseConfig As RESTServiceConfig, ByVal itemParams As ItemParametro) As RESTServiceConfig
        Dim config As RESTServiceConfig = ServiceModules.Tools.Clone(baseConfig)
        config.RESTCfg.Endpoint = Services.Tools.TrataCamposDinamicos(config.RESTCfg.Endpoint, itemParams)
        config.RESTCfg.Content = Services.Tools.TrataCamposDinamicos(config.RESTCfg.Content, itemParams)
        If config.RESTCfg.Headers?.Any Then
            For Each header In config.RESTCfg.Headers
                If Not String.IsNullOrWhiteSpace(header.ParameterValue) Then
                    header.ParameterValue = Services.Tools.TrataCamposDinamicos(header.ParameterValue, itemParams)
                End If
            Next
        End If
        If config.RESTCfg.Parameters?.Any Then
            For Each param In config.RESTCfg.Parameters
                If Not String.IsNullOrWhiteSpace(param.ParameterValue) Then
                    param.ParameterValue = Services.Tools.TrataCamposDinamicos(param.ParameterValue, itemParams)
                End If
            Next
        End If
        Return config
    End Function
End Class
End Namespace
