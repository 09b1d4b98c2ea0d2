' Runs a workflow activity that calls a configured SOAP service, and also imports, exports and
' documents that activity's configuration. Configuration travels as "SOAP|" plus Base64 of the
' JSON of a SOAPServiceConfig: GravaConfig reads it back, or converts an older object string, and
' RecuperaConfig writes it. Execution always goes through ExecItem. The blind ExecMethod calls it
' directly. In the two-step path, PrepareExec resolves parameter values into a string and the
' scheduled ExecMethod replays them through LoadExecParams. Each run yields a SoapApiResponse,
' whose status and configured error outputs FindOutputsForStatus maps to the activity's outputs;
' with XML export on, GetXMLResult turns the service's return value into an attachment.
Imports DrataVia.Library
Imports DrataVia.WFWorkflow.Domain
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Interfaces
Imports DrataVia.WFWorkflow.Modules.Objects
Imports DrataVia.WFWorkflow.Modules.Objects.ServiceModules
Imports DrataVia.WFWorkflow.Modules.Domain
Imports System.Net
Imports DrataVia.WFWorkflow.Services.UI
Imports System.IO
Imports System.Xml.Linq
Imports System.Runtime.CompilerServices
Imports DrataVia.Library.Services
Imports Newtonsoft.Json
Imports DrataVia.WFWorkflow.Modules.Objects.SOAP
Imports System.Text

Namespace WFWorkflow.Modules.UI
''' <summary>
''' Holds no instance fields: every member reloads the activity, item and configuration by id. The
''' only call order that matters is that PrepareExec produces the string the scheduled ExecMethod
''' consumes.
''' </summary>
Public Class WebService
    Inherits LorvavexComponentFactory
    Implements IWFLModule
    Implements IWFLBlindExec
    Implements IWFLDueExec
    Implements IWFLDocumentation


    Public Event ReturnItem As IWFLModule.ReturnItemEventHandler Implements IWFLModule.ReturnItem

    Public Function DeleteItem(ByVal AtividadeId As Integer) As Boolean Implements IWFLModule.DeleteItem
        Return True
    End Function

    ''' <summary>
    ''' Saves imported configuration for atividadeId, and a blank string saves nothing. In both
    ''' branches, parameter values pass through Import.ReplaceActivityIds with importIdentifier
    ''' before SaveSOAPConfig stores them.
    ''' </summary>
    Public Sub GravaConfig(importIdentifier As String, ByVal processoId As Integer, ByVal atividadeId As Integer, ByVal configuracao As String, updateValue As Boolean) Implements IWFLModule.GravaConfig
        If Not String.IsNullOrWhiteSpace(configuracao) Then
            ' Only a leading CRLF triggers this, yet Replace removes every CRLF in the text,
            ' including any inside a legacy object string; the leading one has to go for the
            ' prefix test below to match.
            If configuracao.StartsWith(vbCrLf) Then
                configuracao = configuracao.Replace(vbCrLf, "")
            End If

            If configuracao.StartsWith("SOAP|") Then
                Dim activity As WFWorkflow.Objects.Atividade = WFWorkflow.Services.Processo.Configuration.Atividade.GetInfo(atividadeId)
                Dim soapConfig As SOAPServiceConfig = Nothing
                ' Substring(5) drops the "SOAP|" prefix. The rest is Base64 of UTF-8 JSON, the
                ' same encoding RecuperaConfig produces, so its output can be fed straight back
                ' here.
                soapConfig = JsonConvert.DeserializeObject(Of SOAPServiceConfig)(Encoding.UTF8.GetString(Convert.FromBase64String(configuracao.Substring(5))))
                ' Whatever id the JSON carries is replaced by atividadeId, the activity being
                ' saved.
                soapConfig.ActivityId = atividadeId

                ' Comparing with True makes a Nothing from the null-conditional chain (no SOAPCfg
                ' or no Parameters) skip the loop instead of failing the If.
                If soapConfig.SOAPCfg?.Parameters?.Any = True Then
                    For Each item As Library.Services.ServiceParameter In soapConfig.SOAPCfg.Parameters
                        item.ParameterValue = WFWorkflow.Services.Processo.Import.ReplaceActivityIds(importIdentifier, item.ParameterValue)
                    Next
                End If
                Domain.ServiceModules.Tools.SaveSOAPConfig(activity, soapConfig)
            Else
                ' Any text without the "SOAP|" prefix is read as the older WebService object form;
                ' Tools.GetSOAPServiceConfig converts it to the SOAP configuration shape before
                ' the same SaveSOAPConfig call.
                Dim wsConfig As Modules.Objects.WebService = Library.Objects.GetObjectFromString(GetType(Modules.Objects.WebService), configuracao)
                wsConfig.Id = atividadeId
                wsConfig.Parameters = WFWorkflow.Services.Processo.Import.ReplaceActivityIds(importIdentifier, wsConfig.Parameters)
                Dim _Atividade As WFWorkflow.Objects.Atividade = WFWorkflow.Services.Processo.Configuration.Atividade.GetInfo(atividadeId)
                Dim soapServiceConfig As SOAPServiceConfig = Domain.ServiceModules.Tools.GetSOAPServiceConfig(atividadeId, wsConfig)
                Domain.ServiceModules.Tools.SaveSOAPConfig(_Atividade, soapServiceConfig)
            End If
        End If
    End Sub

    Public Sub Initialize(item As WFWorkflow.Objects.Execucao.ItemParametro, ParamId As Integer) Implements IWFLModule.Initialize

    End Sub
    Public ReadOnly Property IsInteractive() As Boolean Implements IWFLModule.IsInteractive
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property ModuleGuid() As String Implements IWFLModule.ModuleGuid
        Get
            Return "E8588324-A835-408D-A85B-41803920A1E2"
        End Get
    End Property

    ''' <summary>
    ''' Inverse of GravaConfig's "SOAP|" branch: the stored configuration is serialized to JSON,
    ''' UTF-8 encoded and Base64 wrapped, so nothing after the prefix can contain "|" or a line
    ''' break.
    ''' </summary>
    Public Function RecuperaConfig(ByVal atividadeId As Integer) As String Implements IWFLModule.RecuperaConfig
        Dim responseJson = JsonConvert.SerializeObject(Domain.ServiceModules.Tools.GetSOAPConfig(WFWorkflow.Services.Processo.Configuration.Atividade.GetInfo(atividadeId)))
        Return $"SOAP|{Convert.ToBase64String(Encoding.UTF8.GetBytes(responseJson))}"
    End Function
    ''' <summary>
    ''' Return related items when a new ItemProcess is changed on Desk screens
    ''' </summary>
    ''' <param name="AtividadeId">Id of activity</param>
    ''' <returns>Array with related items identifier</returns>
    ''' <remarks>By default returns nothing</remarks>
    Public Function RelatedItems(ByVal AtividadeId As Integer) As IEnumerable(Of RelatedItemsInfo) Implements IWFLModule.RelatedItems
        Return Nothing
    End Function

    Public Function BlindExecute(ByVal AtividadeId As Integer) As Boolean Implements IWFLBlindExec.BlindExecute
        Return True
    End Function


    ''' <summary>
    ''' Returns an empty string unless the stored configuration has both a method name and a URL.
    ''' The "execsoap" glossary text receives MethodName as {0} and Url as {1}.
    ''' </summary>
    Public Function GetDescription(itemId As Integer) As String Implements IWFLDocumentation.GetDescription
        Dim serviceConfig = Domain.ServiceModules.Tools.GetSOAPConfig(WFWorkflow.Services.Processo.Configuration.Atividade.GetInfo(itemId))

        If serviceConfig IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(serviceConfig.SOAPCfg.MethodName) AndAlso Not String.IsNullOrWhiteSpace(serviceConfig.SOAPCfg.Url) Then
            Return String.Format(MngGlossary.GetText("execsoap"), serviceConfig.SOAPCfg.MethodName, serviceConfig.SOAPCfg.Url)
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Holds at most one entry, built only when both method name and URL are set. Note that
    ''' "depsoap" receives Url as {0} and MethodName as {1}, the reverse of GetDescription.
    ''' </summary>
    Public Function GetExternalDependencies(itemId As Integer) As List(Of String) Implements IWFLDocumentation.GetExternalDependencies
        Dim serviceConfig = Domain.ServiceModules.Tools.GetSOAPConfig(WFWorkflow.Services.Processo.Configuration.Atividade.GetInfo(itemId))
        Dim output As New List(Of String)

        If serviceConfig IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(serviceConfig.SOAPCfg.MethodName) AndAlso Not String.IsNullOrWhiteSpace(serviceConfig.SOAPCfg.Url) Then
            output.Add(String.Format(MngGlossary.GetText("depsoap"), serviceConfig.SOAPCfg.Url, serviceConfig.SOAPCfg.MethodName))
        End If

        Return output
    End Function

    Public Function GetComments(itemId As Integer) As String Implements IWFLDocumentation.GetComments
        Return String.Empty
    End Function

    Public Function GetInternalDependencies(itemId As Integer) As List(Of String) Implements IWFLDocumentation.GetInternalDependencies
        Return Nothing
    End Function

    ''' <summary>
    ''' Outcome of one service call: the exception, the HTTP status and the activity's configured
    ''' error outputs. Status 0 with no exception means success without HTTP detail, -1 a
    ''' WebException without an HTTP response, and 500 any other exception. Because this is a
    ''' structure, its default value has no error, status 0 and Nothing outputs, and so it counts as
    ''' success.
    ''' </summary>
    Private Structure SoapApiResponse
        ''' <summary>
        ''' Prefers a WebException found anywhere in the InnerException chain, so its HTTP status
        ''' survives wrapping. Example: an ApplicationException wrapping a WebException with a 404
        ''' response yields status 404, while one wrapping an InvalidOperationException yields 500.
        ''' In the first case ExecutionError becomes the inner WebException, not the wrapper.
        ''' </summary>
        Public Shared Function Create(ByVal ex As Exception, ByVal outputs As IEnumerable(Of ServiceExceptionConfig)) As SoapApiResponse
            Dim wex = TryFindInnerWebException(ex)
            If wex IsNot Nothing Then
                Return New SoapApiResponse(wex, outputs)
            End If

            Return New SoapApiResponse(ex, outputs)
        End Function

        Private Shared Function TryFindInnerWebException(ByVal ex As Exception) As WebException
            If ex Is Nothing Then
                Return Nothing
            End If
            ' Walks InnerException recursively until it finds a WebException or reaches the end of
            ' the chain.
            Return If(TryCast(ex, WebException), TryFindInnerWebException(ex.InnerException))
        End Function

        Public Sub New(ByVal ex As WebException, ByVal outputs As IEnumerable(Of ServiceExceptionConfig))
            _ExecutionError = ex
            ' -1 remains when the WebException has no HttpWebResponse, as on a connection failure.
            ' That keeps the status outside the 100–599 range FindOutputsForStatus matches.
            _HttpStatusCode = If(ex Is Nothing, 0, -1)
            _ErrorOutputs = outputs

            Dim response As HttpWebResponse = TryCast(ex.Response, HttpWebResponse)

            If (response IsNot Nothing AndAlso response.StatusCode > 0) Then
                _HttpStatusCode = response.StatusCode
                Try
                    ' The body is read only when the server declared a positive ContentLength, so
                    ' a chunked response (length -1) leaves ResponseBody as Nothing. Read failures
                    ' are swallowed so that a broken body cannot mask the status already recorded.
                    If response.ContentLength > 0L Then
                        Using s = New StreamReader(response.GetResponseStream(), True)
                            _ResponseBody = s.ReadToEnd()
                        End Using
                    End If
                Catch
                End Try
            End If
            ' Closes the response whether or not its body was read, releasing the connection.
            ex.Response?.Close()
        End Sub

        ''' <summary>
        ''' Private, so it is reached only through Create. Any non-web exception is recorded as
        ''' status 500.
        ''' </summary>
        Private Sub New(ByVal ex As Exception, ByVal outputs As IEnumerable(Of ServiceExceptionConfig))
            _ExecutionError = ex
            _HttpStatusCode = If(ex Is Nothing, 0, 500)
            _ErrorOutputs = outputs
        End Sub

        ''' <summary>
        ''' Starting state for a call: no error and status 0, so IsSuccessStatusCode is True until
        ''' an exception replaces this value.
        ''' </summary>
        Public Sub New(ByVal outputs As IEnumerable(Of ServiceExceptionConfig))
            _ErrorOutputs = outputs
        End Sub


        Private _ExecutionError As Exception
        Private _HttpStatusCode As Integer
        Private _ErrorOutputs As IEnumerable(Of ServiceExceptionConfig)
        Private _ResponseBody As String

        Public ReadOnly Property ExecutionError As Exception
            Get
                Return _ExecutionError
            End Get
        End Property

        Public ReadOnly Property HttpStatusCode As Integer
            Get
                Return _HttpStatusCode
            End Get
        End Property

        Public ReadOnly Property IsSuccessStatusCode As Boolean
            Get
                ' Example: status 0 or 204 with no error is success. 302, -1 or 500 is not, and
                ' neither is any status while ExecutionError is set.
                Return ExecutionError Is Nothing AndAlso (HttpStatusCode = 0 OrElse (HttpStatusCode >= 200 AndAlso HttpStatusCode <= 299))
            End Get
        End Property

        Public ReadOnly Property ErrorOutputs As IEnumerable(Of ServiceExceptionConfig)
            Get
                Return _ErrorOutputs
            End Get
        End Property

        Public ReadOnly Property ResponseBody As String
            Get
                Return _ResponseBody
            End Get
        End Property
    End Structure


    ''' <summary>
    ''' Runs the call inline and then picks the flow. With no error outputs configured, success
    ''' takes the default flow and any failure the parallel flow. With error outputs,
    ''' FindOutputsForStatus chooses specific outputs, whose ids are written into ExecParams.Saidas.
    ''' </summary>
    Public Function ExecMethod(ByRef ExecParams As WFWorkflow.Objects.Execucao.ExecParametros) As WFWorkflow.Objects.Constantes.RetornoAtividade _
        Implements IWFLBlindExec.ExecMethod

        Dim Outputs As IEnumerable(Of WFWorkflow.Objects.AtividadeSaida) = Nothing
        ' Declared outside Try so the Catch can still read ErrorOutputs. If ExecItem itself
        ' throws, this default value has Nothing outputs and the Catch returns FluxoParalelo.
        Dim Response As New SoapApiResponse
        Try
            Response = ExecItem(ExecParams.ItemInfo.AtividadeId, ExecParams.ItemInfo.ItemProcesso.Id, ExecParams.UserId, String.Empty, ExecParams.ItemInfo)
            Outputs = WFWorkflow.Services.Processo.Configuration.Atividade.ListSaidas(ExecParams.ItemInfo.AtividadeId)

            ' This branch runs for successes too: a 2xx selects the output whose Valor is blank.
            If Response.ErrorOutputs IsNot Nothing AndAlso Response.ErrorOutputs.Any() Then
                ' try find exact output based on status code
                Dim outputsOk = FindOutputsForStatus(Response, Outputs)

                If outputsOk IsNot Nothing AndAlso outputsOk.Any Then
                    ' restricted status code output changes 
                    ExecParams.Saidas = New List(Of Integer)(outputsOk.[Select](Function(o) o.Id))
                    Return Constantes.RetornoAtividade.FluxoPadrao
                End If

                ' This throw is caught by the Catch below, which then tries the error output with
                ' InitialStatusCode 0 before falling back to FluxoParalelo.
                Throw New ApplicationException($"Não foi possível encontrar uma saída adequada para HTTP-STATUS {Response.HttpStatusCode} na atividade {ExecParams.ItemInfo.AtividadeId}")
            End If

            Return If(Response.IsSuccessStatusCode, Constantes.RetornoAtividade.FluxoPadrao, Constantes.RetornoAtividade.FluxoParalelo)
        Catch ex As Exception
            ' The error output whose InitialStatusCode is 0 acts as the catch-all for exceptions.
            ' Its Value is matched case-insensitively against each output's Valor, and a null
            ' Value is compared as "-".
            Dim internalOutput = Response.ErrorOutputs?.FirstOrDefault(Function(o) o.InitialStatusCode = 0)
            If internalOutput IsNot Nothing Then
                ' Outputs is Nothing when ListSaidas failed or was never reached, and then no
                ' output can match.
                Dim Output = Outputs?.FirstOrDefault(Function(f) If(internalOutput.Value, "-").Equals(f.Valor, StringComparison.InvariantCultureIgnoreCase))
                If Output IsNot Nothing Then
                    Dim OutputIDs As New List(Of Integer)
                    OutputIDs.Add(Output.Id)
                    ExecParams.Saidas = OutputIDs
                    Return Constantes.RetornoAtividade.FluxoPadrao
                End If
                Return Constantes.RetornoAtividade.FluxoParalelo
            End If

            Return Constantes.RetornoAtividade.FluxoParalelo
        End Try
    End Function

    ''' <summary>
    ''' Second half of a scheduled run: rebuilds the ItemParametro from ids, then replays
    ''' executeParams, the string PrepareExec produced, through ExecItem. Unlike the blind
    ''' ExecMethod, it selects no outputs; it turns any non-success response into an exception for
    ''' the caller.
    ''' </summary>
    Public Sub ExecMethod(atividadeId As Integer, etapaItemId As Integer, itemProcessoId As Integer, userId As Integer, executeParams As String) Implements IWFLDueExec.ExecMethod
        Dim itemParams As New WFWorkflow.Objects.Execucao.ItemParametro With {
            .EtapaItem = WFWorkflow.Services.ItemProcesso.EtapaItem.GetInfo(etapaItemId, Nothing),
            .AtividadeId = atividadeId,
            .ItemProcesso = WFWorkflow.Services.ItemProcesso.GetInfo(itemProcessoId)
        }

        ' SubProcessInfo is loaded only when the step has a positive SubProcessId; otherwise it
        ' stays Nothing.
        If itemParams.EtapaItem.SubProcessId > 0 Then
            itemParams.SubProcessInfo = WFWorkflow.Services.ItemProcesso.SubProcess.GetInfo(itemParams.EtapaItem.SubProcessId)
        End If

        If Not ExecItem(atividadeId, itemProcessoId, userId, executeParams, itemParams).IsSuccessStatusCode Then
            Throw New Exception("Execute webservice error!")
        End If
    End Sub

    ''' <summary>
    ''' Resolves dynamic fields now, through GetExecConfig, so the values sent later are those at
    ''' preparation time. It throws when no configuration exists. It returns an empty string when
    ''' there are no parameters, and ExecItem then resolves fields again at run time, because it
    ''' only replays a non-blank string.
    ''' </summary>
    Public Function PrepareExec(ByRef itemParams As WFWorkflow.Objects.Execucao.ItemParametro) As String Implements IWFLDueExec.PrepareExec
        Dim serviceConfig = Domain.ServiceModules.Tools.GetSOAPConfig(WFWorkflow.Services.Processo.Configuration.Atividade.GetInfo(itemParams.AtividadeId))
        If serviceConfig Is Nothing OrElse serviceConfig.ActivityId < 1 Then
            Throw New Exception("Webservice information not found!")
        End If

        If serviceConfig.SOAPCfg.Parameters Is Nothing OrElse serviceConfig.SOAPCfg.Parameters.Count < 1 Then
            Return String.Empty
        End If

        Dim sb As New StringBuilder
        Dim soapConfig = GetExecConfig(serviceConfig, itemParams)
        sb.Append("SOAP64|")
        For Each recOutput As Library.Services.ServiceParameter In soapConfig.SOAPCfg.Parameters
            ' LoadExecParams parses this format: "SOAP64|" then "nameþvalue|" per parameter, the
            ' value as Base64 of its UTF-8 text, as RecuperaConfig writes, so it holds no "|" or
            ' "þ". Example: A=1 and B=x give "SOAP64|AþMQ==|BþeA==|". Names must not contain "|" or
            ' "þ".
            sb.Append($"{recOutput.ParameterName}þ{Convert.ToBase64String(Encoding.UTF8.GetBytes(If(recOutput.ParameterValue, String.Empty)))}|")
        Next
        Return sb.ToString()
    End Function


    ''' <summary>
    ''' Builds the configuration for one run. SOAPCfg is passed through Tools.Clone, and the
    ''' parameters of that result, not those of baseConfig, are run through TrataCamposDinamicos
    ''' with the item's context. Parameters with blank values are left as they are.
    ''' </summary>
    Private Function GetExecConfig(baseConfig As SOAPServiceConfig, itemParams As Execucao.ItemParametro) As SOAPServiceConfig
        Dim _ExecConfig As New SOAPServiceConfig With {
            .AttAlias = baseConfig.AttAlias,
            .ErrorOutputs = baseConfig.ErrorOutputs,
            .ExportXml = baseConfig.ExportXml,
            .ActivityId = baseConfig.ActivityId,
            .SOAPCfg = Domain.ServiceModules.Tools.Clone(baseConfig.SOAPCfg)
        }

        ' TRATA CAMPOS DINÂMICOS
        If _ExecConfig.SOAPCfg.Parameters?.Any Then
            For Each recParam In _ExecConfig.SOAPCfg.Parameters
                If Not String.IsNullOrWhiteSpace(recParam.ParameterValue) Then
                    recParam.ParameterValue = WFWorkflow.Services.Tools.TrataCamposDinamicos(recParam.ParameterValue, itemParams)
                End If
            Next
        End If

        Return _ExecConfig
    End Function

    ''' <summary>
    ''' Rebuilds the run configuration from a saved string, either PrepareExec's format or an older
    ''' one, looking up values by parameter name. ExecItem calls it only with a non-blank string, so
    ''' dynamic fields are not resolved again here.
    ''' </summary>
    Private Function LoadExecParams(baseConfig As SOAPServiceConfig, strParams As String) As SOAPServiceConfig
        ' Unlike GetExecConfig, SOAPCfg is taken without Tools.Clone. The replacements below
        ' therefore write into the SOAPCfg object of baseConfig itself.
        Dim _ExecConfig As New SOAPServiceConfig With {
            .AttAlias = baseConfig.AttAlias,
            .ErrorOutputs = baseConfig.ErrorOutputs,
            .ExportXml = baseConfig.ExportXml,
            .ActivityId = baseConfig.ActivityId,
            .SOAPCfg = baseConfig.SOAPCfg
        }

        If _ExecConfig.SOAPCfg.Parameters?.Any Then
            Dim paramValues As Dictionary(Of String, String)
            If Not String.IsNullOrWhiteSpace(strParams) Then
                paramValues = New Dictionary(Of String, String)

                If strParams.StartsWith("SOAP|") OrElse strParams.StartsWith("SOAP64|") Then
                    ' The trailing "|" leaves an empty last piece, which is skipped because it has
                    ' no "þ". After "SOAP64|" the Base64 text after the "þ" is decoded back into
                    ' the value; after "SOAP|", as actions scheduled earlier hold, the text between
                    ' the first and second "þ" is the value. A repeated name makes Dictionary.Add throw.
                    For Each paramV In strParams.Substring(strParams.IndexOf("|") + 1).Split("|")
                        If paramV.Contains("þ") Then
                            paramValues.Add(paramV.Split("þ")(0), If(strParams.StartsWith("SOAP|"), paramV.Split("þ")(1), Encoding.UTF8.GetString(Convert.FromBase64String(paramV.Split("þ")(1)))))
                        End If
                    Next
                Else
                    ' Text without either prefix goes to Tools.GetOldParamValues. Its result is
                    ' read below with ContainsKey and indexed by parameter name.
                    paramValues = Domain.ServiceModules.Tools.GetOldParamValues(strParams)
                End If

                For Each recParam In _ExecConfig.SOAPCfg.Parameters
                    ' Parameters configured blank stay blank even when the string supplies a
                    ' value. Names absent from the string keep their configured text, unresolved.
                    If Not String.IsNullOrWhiteSpace(recParam.ParameterValue) AndAlso paramValues.ContainsKey(recParam.ParameterName) Then
                        recParam.ParameterValue = paramValues.Item(recParam.ParameterName)
                    End If
                Next
            End If
        End If

        Return _ExecConfig
    End Function

    ''' <summary>
    ''' Performs one call. Exceptions raised inside its Try do not escape: WebExceptions and all
    ''' others come back as a SoapApiResponse. When executeParams is given, saved values are
    ''' replayed through LoadExecParams; otherwise dynamic fields are resolved now from itemParams.
    ''' </summary>
    Private Function ExecItem(ByVal atividadeId As Integer, ByVal itemProcessoId As Integer, ByVal userId As Integer, ByVal executeParams As String, ByVal itemParams As Execucao.ItemParametro) As SoapApiResponse
        Dim _ItemInfo As IWItemProcesso = WFWorkflow.Services.ItemProcesso.GetInfo(itemProcessoId)
        Dim _Atividade As WFWorkflow.Objects.Atividade = WFWorkflow.Services.Processo.Configuration.Atividade.GetInfo(atividadeId)
        Dim _ExecConfig As SOAPServiceConfig = Domain.ServiceModules.Tools.GetSOAPConfig(_Atividade)
        ' Starts as success (status 0, no error) but already carries the error outputs, so
        ' FindOutputsForStatus can still map a 2xx result.
        Dim response As New SoapApiResponse(_ExecConfig.ErrorOutputs)

        Try
            Dim execConfig = If(Not String.IsNullOrWhiteSpace(executeParams), LoadExecParams(_ExecConfig, executeParams), GetExecConfig(_ExecConfig, itemParams))
            execConfig.SOAPCfg.ThrowErrorOnException = True
            Dim sr As Library.Services.ServiceReturn = New SOAPServices(execConfig.SOAPCfg).ExecuteService(False)

            ' With ExportXml off, the service's return value is discarded and no attachment is
            ' made; the call still counts as success.
            If Not execConfig.ExportXml Then
                Return response
            End If

            ' This NullReferenceException is caught below and comes back as a status-500 response.
            If sr.ReturnContent Is Nothing Then
                Throw New NullReferenceException("Web Service didn't return data")
            End If

            Dim Anexo As New WFWorkflow.Objects.AnexoItem With {
                .AliasAtiv = execConfig.AttAlias,
                .AtividadeId = atividadeId,
                .Ativo = True,
                .Content = GetXMLResult(atividadeId, execConfig.AttAlias, sr.ReturnContent, execConfig.SOAPCfg.Endpoint, execConfig.SOAPCfg.MethodName),
                .Descricao = String.Format(MngGlossary.GetText("dataacquired"), _Atividade.Nome),
                .Inclusao = Date.Now(),
                .Item = _ItemInfo.Item,
                .Modulo = "WebService",
                .Nome = execConfig.SOAPCfg.MethodName,
                .NomeArquivo = String.Empty,
                .ProcessoId = _ItemInfo.ProcessoId,
                .TipoAnexo = Constantes.TipoAnexo.AnexoCadastro,
                .UserId = userId,
                .SubProcessId = GetSubProcessId(itemParams),
                .EtapaId = itemParams.StepId,
                .ListaAcesso = String.Empty
            }
            ' A result below 1 is treated as failure, which also ends in a 500 response.
            If WFWorkflow.Services.ItemWorkflow.Anexo.Create(Anexo) < 1 Then
                Throw New Exception("Item attachment could not be created!")
            End If
        Catch ex As WebException
            ' A direct WebException keeps its HTTP status and response body and, unlike the branch
            ' below, raises no monitoring event.
            Return New SoapApiResponse(ex, _ExecConfig.ErrorOutputs)
        Catch ex As Exception
            Dim errorMessage = "Lorvavex WebService Module Error" & Environment.NewLine
            If _ItemInfo IsNot Nothing AndAlso _ItemInfo.Item IsNot Nothing Then
                errorMessage &= "ItemWorkflow Name: " & _ItemInfo.Item.Nome & Environment.NewLine
                errorMessage &= "ItemWorkflow Id: " & _ItemInfo.Item.Id & Environment.NewLine
                errorMessage &= "ItemProcesso Id: " & _ItemInfo.Id & Environment.NewLine
                errorMessage &= "Counter Id: " & _ItemInfo.CounterId & Environment.NewLine
            Else
                errorMessage &= "ItemInfo is NULL"
            End If

            ' The wrapper adds the item details. Create still looks for a WebException nested in
            ' ex, so a wrapped HTTP failure keeps its real status instead of 500.
            Dim apiResp = SoapApiResponse.Create(New ApplicationException(errorMessage, ex), _ExecConfig.ErrorOutputs)
            Monitoring.Events.Raise(Monitoring.EventTypes.Error, "Lorvavex WebService", errorMessage, Monitoring.EventCodes.WebServiceError, Nothing)

            Return apiResp
        End Try

        Return response
    End Function

    ''' <summary>
    ''' Turns the service's return value into an XML document string. The root element carries URL
    ''' and METHOD attributes and, in most branches, one ITEM child per record. Branch order
    ''' matters: a List(Of Dictionary(Of String, Object)) is matched by its own test before the
    ''' name-based "list" test can take it, and plain System types are matched before the
    ''' property-reflection fallback.
    ''' </summary>
    Friend Shared Function GetXMLResult(ByVal atividadeId As Integer, ByVal aliasAnexo As String, ByVal result As Object, ByVal serviceURL As String,
                                        ByVal serviceMethod As String) As String

        ' An empty alias falls back to WEBSERVICE_{id}; for example, activity 42 with no alias
        ' gives the root <WEBSERVICE_42>. A non-empty alias is used as is and has to be a valid
        ' XML name, or the XElement constructor throws.
        Dim elementName As String = IIf(String.IsNullOrWhiteSpace(aliasAnexo), $"WEBSERVICE_{atividadeId}", aliasAnexo).ToString
        'THE ROOTNAME OF FILE CANNOT BEGIN WITH NUMBERs
        Dim root As New XElement(elementName, New XAttribute("URL", serviceURL), New XAttribute("METHOD", serviceMethod))

        ' A null result yields just a <NORETURN/> child, though ExecItem rejects null content
        ' before calling.
        If result Is Nothing Then
            root.Add(New XElement("NORETURN"))

        ElseIf result.GetType.Name.ToUpper.Contains("DATATABLE") Then
            ' WriteXml emits one child per row, each holding one child per column. Every row
            ' becomes an ITEM and every column a CDATA child; for example, 2 rows with columns A
            ' and B give two ITEMs, each holding <A> and <B>.
            Dim datatableObj As DataTable = CType(result, DataTable)

            Dim xmlString As String
            Using sw As New StringWriter()
                datatableObj.WriteXml(sw)
                xmlString = sw.ToString()
            End Using

            Dim doc As XElement = XElement.Parse(xmlString)
            Dim cnt As Integer = doc.Elements().Count - 1

            For k As Integer = 0 To cnt
                root.Add(New XElement("ITEM"))
                ' root.Elements().ElementAt(k) is the ITEM just added, because URL and METHOD are
                ' attributes and the ITEMs are the root's only child elements.
                For i As Integer = 0 To doc.Elements().ElementAt(k).Elements().Count - 1
                    root.Elements().ElementAt(k).Add(SetElementContent(doc.Elements().ElementAt(k).Elements().ElementAt(i).Name.ToString,
                                                                       doc.Elements().ElementAt(k).Elements().ElementAt(i).Value))
                Next
            Next

        ElseIf TypeOf result Is Dictionary(Of String, Object) Then
            ' A single dictionary becomes one ITEM with a CDATA child per key, so every key has to
            ' be a valid XML element name.
            root.Add(New XElement("ITEM"))
            Dim resultDictionary As Dictionary(Of String, Object) = CType(result, Dictionary(Of String, Object))

            For Each element In resultDictionary
                root.Element("ITEM").Add(New XElement(element.Key, New XCData(Convert.ToString(element.Value))))
            Next
        ElseIf TypeOf result Is List(Of Dictionary(Of String, Object)) Then
            Dim resultListDict As List(Of Dictionary(Of String, Object)) = CType(result, List(Of Dictionary(Of String, Object)))

            ' Adds one ITEM per dictionary, in list order. ElementAt(i) again relies on the ITEMs
            ' being the root's only children.
            For i As Integer = 0 To resultListDict.Count - 1
                root.Add(New XElement("ITEM"))
                Dim dict As Dictionary(Of String, Object) = resultListDict.ElementAt(i)

                For Each element In dict
                    root.Elements.ElementAt(i).Add(New XElement(element.Key, New XCData(Convert.ToString(element.Value))))
                Next
            Next
        ElseIf result.GetType.IsArray Then
            ' Arrays of any element type are boxed to Object. Elements that
            ' Library.Objects.IsObjectType accepts are expanded property by property through
            ' GetPropertyElement; any others are added directly as the content of their ITEM.
            Dim objectArray As Object() = CType(result, Array).Cast(Of Object)().ToArray()

            For i As Integer = 0 To objectArray.Length - 1
                root.Add(New XElement("ITEM"))
                If Library.Objects.IsObjectType(objectArray(i).GetType) Then
                    Dim props As IList(Of Reflection.PropertyInfo) = objectArray(i).GetType.GetProperties()
                    For Each item As Reflection.PropertyInfo In props
                        root.Elements.ElementAt(i).Add(GetPropertyElement(item, objectArray(i), item.Name))
                    Next
                Else
                    root.Elements.ElementAt(i).Add(objectArray(i))
                End If
            Next
        ElseIf result.GetType.Name.ToLowerInvariant.StartsWith("list") _
            AndAlso result.GetType.FullName.ToLowerInvariant.StartsWith("system.") Then
            ' Reached for System types whose name starts with "List", such as List(Of String). The
            ' enumerator walks them like the array branch does, with pos indexing the ITEM being
            ' filled.
            Dim ilist As IEnumerable = TryCast(result, IEnumerable)
            If ilist IsNot Nothing Then

                Dim enumList = ilist.GetEnumerator
                Dim pos As Integer = 0
                While enumList.MoveNext
                    root.Add(New XElement("ITEM"))
                    If Library.Objects.IsObjectType(enumList.Current.GetType) Then
                        Dim enumValues As IList(Of Reflection.PropertyInfo) = enumList.Current.GetType.GetProperties
                        For Each enumValue As Reflection.PropertyInfo In enumValues
                            root.Elements.ElementAt(pos).Add(GetPropertyElement(enumValue, enumList.Current, enumValue.Name))
                        Next
                    Else
                        root.Elements.ElementAt(pos).Add(enumList.Current)
                    End If
                    pos += 1
                End While
            End If

        ElseIf result.GetType.FullName.ToUpper.StartsWith("SYSTEM.XML.XML") Then
            ' XML-typed results are cast to XmlElement. Only InnerXml is kept, as CDATA in
            ' ITEM/VALUE, so the element's own tag and attributes are not carried over.
            Dim xmlResult As System.Xml.XmlElement = CType(result, System.Xml.XmlElement)
            root.Add(New XElement("ITEM", SetElementContent("VALUE", xmlResult.InnerXml.ToString)))

        ElseIf result.GetType.FullName.ToUpper.StartsWith("SYSTEM.") AndAlso Type.GetType(result.GetType.FullName) IsNot Nothing Then
            ' Type.GetType resolves a bare full name only for types in the core library or the
            ' calling assembly. Values such as String, Int32 or DateTime therefore land here as
            ' ToString text, while System types from other assemblies fall through to property
            ' reflection.
            root.Add(New XElement("ITEM", SetElementContent("VALUE", result.ToString)))
        Else
            ' Any other object becomes one ITEM with a child element per public property.
            root.Add(New XElement("ITEM"))
            Dim properties As IList(Of Reflection.PropertyInfo) = result.GetType.GetProperties

            For Each item As Reflection.PropertyInfo In properties
                root.Element("ITEM").Add(GetPropertyElement(item, result, item.Name))
            Next
        End If

        Dim builder As New System.Text.StringBuilder
        ' The declaration is written as literal text because XElement.ToString does not include
        ' one.
        builder.AppendLine("<?xml version=""1.0"" encoding=""ISO-8859-1""?>")
        builder.AppendLine(root.ToString)

        Return builder.ToString

    End Function

    ''' <summary>
    ''' Builds the element for one property of itemObject, named after the property. Null values
    ''' become empty CDATA, and primitives and System types resolvable by Type.GetType become CDATA
    ''' text. Arrays and System lists get one child per entry, named after the entry's type in lower
    ''' case. Any other type is expanded recursively, one element per property.
    ''' </summary>
    Private Shared Function GetPropertyElement(ByVal item As Reflection.PropertyInfo, ByVal itemObject As Object, ByVal elementName As String) As XElement
        ' A null value is replaced by String.Empty, which the reference test below catches, so a
        ' null property gives an element holding an empty CDATA section.
        Dim itemValue As Object = If(item.GetValue(itemObject, Nothing), String.Empty)
        Dim propertyElement As New XElement(item.Name)

        If item?.PropertyType IsNot Nothing Then
            If itemValue Is Nothing OrElse itemValue Is String.Empty Then
                propertyElement = New XElement(item.Name, New XCData(String.Empty))
            ElseIf item.PropertyType.IsPrimitive Then
                propertyElement = New XElement(item.Name, New XCData(itemValue.ToString))
            ElseIf item.PropertyType.IsArray Then
                ' Entries that IsObjectType rejects become an element named after their
                ' lower-cased type that holds the value, for example 1 as <int32>1</int32>.
                ' Entries it accepts get an element named after their type, filled with their
                ' properties.
                Dim arrayValues As Object() = CType(itemValue, Array).Cast(Of Object)().ToArray()
                For i As Integer = 0 To arrayValues.Length - 1
                    If Library.Objects.IsObjectType(arrayValues(i).GetType) Then
                        propertyElement.Add(New XElement(arrayValues(i).GetType.Name.ToLowerInvariant()))
                        Dim props As IList(Of Reflection.PropertyInfo) = arrayValues(i).GetType().GetProperties()
                        For Each recProp As Reflection.PropertyInfo In props
                            ' ElementAt(i) finds the element for this entry, because each array
                            ' entry adds exactly one child.
                            propertyElement.Elements.ElementAt(i).Add(GetPropertyElement(recProp, arrayValues(i), recProp.Name))
                        Next
                    Else
                        propertyElement.Add(New XElement(arrayValues(i).GetType.Name.ToLowerInvariant(), arrayValues(i)))
                    End If
                Next
            ElseIf item.PropertyType.Name.ToLowerInvariant.StartsWith("list") _
                    AndAlso item.PropertyType.FullName.ToLowerInvariant.StartsWith("system.") Then
                Dim ienumList As IEnumerable = TryCast(itemValue, IEnumerable)
                If ienumList IsNot Nothing Then

                    Dim itemsList = ienumList.GetEnumerator
                    Dim pos As Integer = 0
                    While itemsList.MoveNext
                        ' The child's name comes from the pos-th entry, which is the same object
                        ' as Current.
                        propertyElement.Add(New XElement(ienumList.Cast(Of Object).ElementAtOrDefault(pos).GetType.Name.ToLowerInvariant))
                        If Library.Objects.IsObjectType(itemsList.Current.GetType) Then
                            Dim enumValues As IList(Of Reflection.PropertyInfo) = itemsList.Current.GetType.GetProperties
                            For Each enumValue As Reflection.PropertyInfo In enumValues
                                propertyElement.Elements.ElementAt(pos).Add(GetPropertyElement(enumValue, itemsList.Current, enumValue.Name))
                            Next
                        Else
                            propertyElement.Elements.ElementAt(pos).Add(itemsList.Current)
                        End If
                        pos += 1
                    End While

                End If

            ElseIf Not item.PropertyType.IsArray AndAlso Type.GetType(item.PropertyType.FullName) Is Nothing Then
                ' Types whose full name Type.GetType cannot resolve, such as application classes
                ' or types from other assemblies, are expanded by their public properties,
                ' recursing through this method.
                For Each subItem As Reflection.PropertyInfo In itemValue.[GetType]().GetProperties()
                    propertyElement.Add(GetPropertyElement(subItem, itemValue, subItem.Name))
                Next
            ElseIf Type.GetType(item.PropertyType.FullName) IsNot Nothing Then
                ' Resolvable non-primitive types, such as String, DateTime or Decimal, become
                ' CDATA text.
                propertyElement = New XElement(item.Name, New XCData(itemValue.ToString))
            End If
        End If
        Return propertyElement
    End Function

    ''' <summary>
    ''' A null value leaves the element empty (&lt;Name /&gt;), whereas GetPropertyElement writes an
    ''' empty CDATA section for null.
    ''' </summary>
    Private Shared Function SetElementContent(ByVal elementName As String, ByVal elementValue As Object) As XElement
        Dim retElement As New XElement(elementName)
        If elementValue IsNot Nothing Then
            retElement.Add(New XCData(elementValue.ToString))
        End If
        Return retElement
    End Function

    ''' <summary>
    ''' Appends to baseElement an element named after baseProperty, filled from resultValue's
    ''' properties. Calls with loopDepth above 10 add nothing; the non-array recursion passes
    ''' loopDepth + 1, so a chain started at 0 stops past depth 10.
    ''' </summary>
    Private Shared Sub AppendObjectProperties(ByVal baseElement As XElement,
                                              ByVal resultValue As Object, ByVal baseProperty As Reflection.PropertyInfo, ByVal loopDepth As Integer)
        'VALIDAÇÃO COMO PRECAUÇÃO PARA EVITAR VERSÕES REDUNDANTES DE LOOP INFINITO POIS LOOP INFINITO CASCATA NA FUNÇÃO DE CHAMADA ABAIXO
        If loopDepth > 10 Then
            Return
        End If
        Dim Element As New XElement(baseProperty.Name)
        If baseProperty.PropertyType.IsArray Then
            Dim objArray As IEnumerable = baseProperty.GetValue(resultValue, Nothing)
            For Each objArrayItem In objArray
                If Not Library.Objects.IsObjectType(objArrayItem.GetType) Then
                    'CRIAR UM SET ELEMENT CONTENT PARA CADA SUBITEM DO ARRAY
                    Element.Add(SetElementContent("VALUE", objArray.ToString))
                Else
                    ' Object entries of the array become an element named after their type, and
                    ' their simple properties become CDATA children through SetElementContent.
                    Dim simpleSubElement As New XElement(objArrayItem.GetType.Name)
                    For Each simpleProperty In objArrayItem.GetType.GetProperties
                        If Not Library.Objects.IsObjectType(simpleProperty.PropertyType) Then
                            simpleSubElement.Add(SetElementContent(simpleProperty.Name.ToString, simpleProperty.GetValue(objArrayItem, Nothing)))
                        Else
                            'PARA CADA PROPRIEDADE DE UM ITEM SIMPLES, DEVE CRIAR UM NÓ
                            'SE A ÚNICA PROPRIEDADE SIMPLES, deve criar um nó também
                            AppendObjectProperties(simpleSubElement, objArrayItem, simpleProperty, loopDepth)
                        End If
                    Next
                    Element.Add(simpleSubElement)
                End If
            Next
        Else
            For Each simpleProperty In baseProperty.PropertyType.GetProperties
                If Not Library.Objects.IsObjectType(simpleProperty.PropertyType) Then
                    'PARA CADA PROPRIEDADE SIMPLES, DEVE CRIAR UM O ELEMENTO ATRAVÉS DO SET ELEMENT COM ESTE VALOR
                    Element.Add(SetElementContent(simpleProperty.Name.ToString, simpleProperty.GetValue(resultValue, Nothing)))
                Else
                    'PARA CADA PROPRIEDADE DE UM ITEM SIMPLES, DEVE CRIAR UM NÓ
                    AppendObjectProperties(Element, resultValue, simpleProperty, loopDepth + 1)
                End If
            Next
        End If
        baseElement.Add(Element)
    End Sub

    'encontra output que possa ser o indicado para usar e executar com o response recebido, com execessão de erro.
    Private Function FindOutputsForStatus(ByVal response As SoapApiResponse, ByVal outputs As IEnumerable(Of WFWorkflow.Objects.AtividadeSaida)) As IEnumerable(Of WFWorkflow.Objects.AtividadeSaida)

        ' Picks outputs in this order. A success picks the output with a blank Valor. A status in
        ' 100–599 picks the output whose Valor matches the first error output whose
        ' InitialStatusCode–FinalStatusCode range holds the status. If nothing matched and an
        ' exception exists, the error output with InitialStatusCode 0 is used. Example: 404 with a
        ' 400–499 range whose Value is "client" returns the output with Valor "client", while -1
        ' goes straight to the fallback.
        Dim _outputs = New List(Of WFWorkflow.Objects.AtividadeSaida)()

        ' process success resposes
        If response.IsSuccessStatusCode OrElse response.HttpStatusCode >= 100 AndAlso response.HttpStatusCode <= 599 Then
            If ((response.IsSuccessStatusCode)) Then
                _outputs.Add(outputs.FirstOrDefault(Function(o) String.IsNullOrWhiteSpace(o.Valor)))
            Else
                ' The first matching range wins, so overlapping ranges are resolved by list order.
                Dim errorOutput = response.ErrorOutputs?.FirstOrDefault(Function(o) o.InitialStatusCode <= response.HttpStatusCode AndAlso o.FinalStatusCode >= response.HttpStatusCode)
                If errorOutput IsNot Nothing Then
                    Dim AtividadeSaida = outputs?.FirstOrDefault(Function(f) If(errorOutput.Value, "-").Equals(f.Valor, StringComparison.InvariantCultureIgnoreCase))
                    If AtividadeSaida IsNot Nothing Then
                        _outputs.Add(AtividadeSaida)
                    End If
                End If
            End If
        End If

        ' Also reached when a 4xx or 5xx status matched no range. A success never gets here,
        ' because success requires ExecutionError to be Nothing.
        If (Not _outputs.Any() AndAlso response.ExecutionError IsNot Nothing) Then
            Dim internalOutput = response.ErrorOutputs?.FirstOrDefault(Function(o) o.InitialStatusCode = 0)
            If internalOutput IsNot Nothing Then
                Dim AtividadeSaida = outputs?.FirstOrDefault(Function(f) If(internalOutput.Value, "-").Equals(f.Valor, StringComparison.InvariantCultureIgnoreCase))
                If AtividadeSaida IsNot Nothing Then
                    _outputs.Add(AtividadeSaida)
                End If
            End If
        End If

        Return _outputs

    End Function
End Class
End Namespace
