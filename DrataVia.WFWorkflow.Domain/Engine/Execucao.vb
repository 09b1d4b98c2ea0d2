' Runs one workflow execution request for a process item and walks the process graph from the
' triggering component to the point where it must wait. ExecutaWF checks who owns the step item,
' calls Run, and then either refreshes observer caches or clears the item's pending events,
' depending on the result. Run processes the current component through ProcessaComponentes, asks
' PreparaEventoSucessor what comes next, and then recurses on the successor, returns a user
' interaction, or deletes the finished step item. ExecParametros is the shared state: Origem,
' OrigemId and EventoId name the current component, Saidas and Atividades carry exits and chained
' activities from processing to routing, and DeleteEtapaItemId marks the step item to remove once
' routing ends. Extra successors are stored as pending events ordered by ExecOrder and resumed
' later. Creating a step also works out which users may act on it, through a cascade of access
' lists, restrictions and managers.
Imports System.Collections.Generic
Imports DrataVia.WFWorkflow.Objects
Imports System.Linq
Imports WFExec = DrataVia.WFWorkflow.Objects.Execucao

Namespace Engine
''' <summary>
''' Module members are shared by every caller in the application domain. The only module-level state
''' is ContextItems and the LastEvent order marker. Everything else travels in the ExecParametros
''' instance passed by reference.
''' </summary>
Public Module Execucao
    ' Workflow execution logic
    Private Const LastEvent As Int32 = 99999


#Region "Main Execution Entry"

    ''' <summary>
    ''' Execute an exec request for a StepItem
    ''' </summary>
    ''' <param name="execParams">Execution parameters</param>
    ''' <returns>Execution return value</returns>
    Public Function ExecutaWF(ByRef execParams As WFExec.ExecParametros) As WFExec.RetornoExecucao


        ' The whole request is wrapped so that any exception, including the loop guard and the
        ' pending-event check in DeleteEtapaItem, ends as an Erro result with the item's pending
        ' events removed.
        Try

            ' Starts timing before the ownership check, so even an early Ocupado return produces a
            ' performance entry.
            StartPerformanceMonitoring(execParams)

            WriteTraceInfo(execParams, "EXECSTART")

            ' Outside the service interface, a step item bound to a user (UsuVinculado nonzero)
            ' can be run only by that user. For example, UsuVinculado 12 with UserId 7 returns
            ' Ocupado without touching ExecutedEvents or running anything.
            If execParams.DeviceInterface <> Constantes.InterfaceType.Service Then
                If execParams.ItemInfo.EtapaItem.UsuVinculado <> 0 Then
                    If execParams.ItemInfo.EtapaItem.UsuVinculado <> execParams.UserId Then
                        Return New WFExec.RetornoExecucao(WFExec.RetornoExecucao.TpRetorno.Ocupado)
                    End If
                End If
            End If

            'Clear the original execution data
            execParams.ExecutedEvents = Nothing

            ' ExecutedEvents was cleared just above, so the loop counter in TestaLoopInfinito
            ' starts fresh for each top-level request even though Run recurses many times over the
            ' same dictionary.
            Dim RetornoExecucao = Run(execParams)


            ' On OK, observer caches are refreshed. If processing set Finalizado on the item
            ' process (FinalizaItem when only one step item remains, or CancelaItem), the item is
            ' closed through ControleItem.Finaliza.
            If RetornoExecucao.Retorno = WFExec.RetornoExecucao.TpRetorno.OK Then
                UpdateMetaInfo(execParams)

                If execParams.ItemInfo.ItemProcesso.Finalizado Then
                    ControleItem.Finaliza(execParams)
                End If
            ElseIf RetornoExecucao.Retorno = WFExec.RetornoExecucao.TpRetorno.Ocupado OrElse
               RetornoExecucao.Retorno = WFExec.RetornoExecucao.TpRetorno.Erro Then
                ' Ocupado and Erro discard all pending events of the item process, so no
                ' half-routed branch is resumed later. Interact keeps them for when the user
                ' answers.
                EliminaPendencias(execParams.ItemInfo.ItemProcesso.Id)
            End If

            Return RetornoExecucao
        Catch ex As Exception

            ' The error event carries the item description built from whatever execParams holds at
            ' the moment of failure. Because Run rewrites Origem and OrigemId as it moves, these
            ' point at the component that failed, not the one that started the request.
            LogErrorMessage(execParams, ex)
            EliminaPendencias(execParams.ItemInfo.ItemProcesso.Id)

            Return (New WFExec.RetornoExecucao(WFExec.RetornoExecucao.TpRetorno.Erro))

        Finally
            ' The Finally block runs on every exit path, including the early Ocupado return and
            ' the exception path, so EXECEND and the performance event always pair with their
            ' start.
            ClosePerformanceMonitoring(execParams)

            WriteTraceInfo(execParams, "EXECEND")
        End Try
    End Function

#End Region

#Region "Performance Monitoring"

    ''' <summary>
    ''' When performance logging is enabled and a web request exists, the current time is stored in
    ''' HttpContext.Items under a fixed key. An existing value is overwritten, so a second execution
    ''' in the same request is timed from its own start.
    ''' </summary>
    Private Sub StartPerformanceMonitoring(ByVal execParams As WFExec.ExecParametros)
        ' Workflow Execution Performance monitoring
        Dim _LogPerformance As Boolean = Library.Settings.GetSetting(Of Boolean)("Lorvavex.Performance.LogWorkflowExecution", False)

        If _LogPerformance Then

            Try

                ' Without an HTTP context (service or API host) there is nowhere to keep the start
                ' time, so monitoring is silently skipped. ClosePerformanceMonitoring makes the
                ' same check.
                If Web.HttpContext.Current Is Nothing Then
                    Return
                End If

                If Web.HttpContext.Current.Items.Contains("Lorvavex.WorkflowRequestStart") Then
                    Web.HttpContext.Current.Items("Lorvavex.WorkflowRequestStart") = Now()
                Else
                    Web.HttpContext.Current.Items.Add("Lorvavex.WorkflowRequestStart", Now())
                End If

            Catch ex As Exception
                ' Nothing specific to do...otherwise we might add new 
                ' errors to existing ones. Simply discard...
            End Try

        End If
    End Sub

    ''' <summary>
    ''' Builds a multi-line report with item, step, client address, user and timings, and raises it
    ''' as a performance event. Any failure while building it is discarded so that monitoring never
    ''' changes the execution result.
    ''' </summary>
    Private Sub ClosePerformanceMonitoring(ByVal execParams As WFExec.ExecParametros)
        ' Workflow Execution Performance monitoring
        Dim _LogPerformance As Boolean = Library.Settings.GetSetting(Of Boolean)("Lorvavex.Performance.LogWorkflowExecution", False)

        If _LogPerformance Then

            Try


                If Web.HttpContext.Current Is Nothing Then
                    Return
                End If

                Dim strBuilderMsg As New System.Text.StringBuilder()

                strBuilderMsg.AppendLine("## WORKFLOW PERFORMANCE ##")

                strBuilderMsg.AppendLine(String.Format("ItemId:{0}", execParams.ItemInfo.ItemProcesso.Id))

                ' Etapa can be unset for executions that start without a step, so the step line is
                ' optional.
                If execParams.ItemInfo.Etapa IsNot Nothing Then
                    strBuilderMsg.AppendLine(String.Format("Step:{0} [{1}]", execParams.ItemInfo.Etapa.Nome, execParams.ItemInfo.Etapa.Id))
                End If

                If Web.HttpContext.Current IsNot Nothing Then
                    strBuilderMsg.AppendLine(String.Format("ClientIP:{0}", Web.HttpContext.Current.Request.UserHostAddress))

                    ' User might be null for some requests (e.g. file download).
                    ' In this case we skip the infos.
                    If AccessManagement.AdvancedManagement.UserInfoManager.CurrentUser IsNot Nothing Then
                        strBuilderMsg.AppendLine(String.Format("User:{0} [{1}]", _
                                                               AccessManagement.AdvancedManagement.UserInfoManager.CurrentUser.FullName, _
                                                               AccessManagement.AdvancedManagement.UserInfoManager.CurrentUser.Id))
                    Else
                        strBuilderMsg.AppendLine("User: N/A")
                    End If
                End If

                ' The start value can be missing if the setting was off when the execution started
                ' or the context was replaced. Start and duration are then reported as N/A while
                ' the end time is still given.
                If Web.HttpContext.Current.Items("Lorvavex.WorkflowRequestStart") Is Nothing Then
                    strBuilderMsg.AppendLine("StartTime: N/A")
                    strBuilderMsg.AppendLine(String.Format("EndTime: {0}", Now.ToString("yyyy-MM-dd HH:mm:ss.fff")))
                    strBuilderMsg.AppendLine("Duration: N/A")
                Else
                    Dim startTime As DateTime = CType(Web.HttpContext.Current.Items("Lorvavex.WorkflowRequestStart"), DateTime)

                    strBuilderMsg.AppendLine(String.Format("StartTime: {0}", startTime.ToString("yyyy-MM-dd HH:mm:ss.fff")))
                    strBuilderMsg.AppendLine(String.Format("EndTime: {0}", Now.ToString("yyyy-MM-dd HH:mm:ss.fff")))
                    ' Duration is end minus start, converted to whole milliseconds. For example, a
                    ' start of 10:00:00.250 and an end of 10:00:01.000 gives "Duration: 750 ms".
                    Dim interval As TimeSpan = Now - startTime
                    strBuilderMsg.AppendLine(String.Format("Duration: {0} ms", CType(interval.TotalMilliseconds, Long)))
                End If

                ' The report goes out as a performance event under the engine-internals code,
                ' separate from the workflow error events raised by LogErrorMessage.
                Monitoring.Events.Raise(Monitoring.EventTypes.performance, _
                                        "Workflow Execution", _
                                        strBuilderMsg.ToString(), _
                                        Monitoring.EventCodes.EngineInternals, _
                                        Nothing)

            Catch ex As Exception
                ' Nothing specific to do...otherwise we might add new 
                ' errors to existing ones. Simply discard...
            End Try

        End If
    End Sub

#End Region


#Region "Execução"

    ''' <summary>
    ''' Refresh observer item meta information
    ''' </summary>
    ''' <param name="execParams">Execution parameters</param>
    Private Sub UpdateMetaInfo(ByVal execParams As WFExec.ExecParametros)

        ' Observers are listed per process definition (ProcessoId), not per item. Each one gets
        ' this item's cached information rebuilt from ItemInfo.
        Dim observers As IEnumerable(Of ItemObserver) = ItemCache.Observers.List(execParams.ItemInfo.ItemProcesso.ProcessoId)

        ' A null or empty observer list leaves the caches untouched.
        If observers IsNot Nothing AndAlso observers.Count <> 0 Then
            For Each observer As ItemObserver In observers
                ItemCache.CacheInfo.UpdateCacheInfo(execParams.ItemInfo, observer, False)
            Next
        End If

    End Sub

    ''' <summary>
    ''' Executes a workflow execution request
    ''' </summary>
    ''' <param name="execParams">Execution parameters</param>
    ''' <returns>Execution Return value</returns>
    Private Function Run(ByRef execParams As WFExec.ExecParametros) As WFExec.RetornoExecucao

        ' The loop guard runs before any trace is written. An event repeating more than 50 times
        ' throws here, and ExecutaWF turns that into Erro.
        TestaLoopInfinito(execParams)

        'grava trace do início da execução para o Componente que gera o evento
        SaveExecData(execParams, "START", execParams.Origem, execParams.OrigemId, True)

        ' retornoProcessamento is the component's own result. retornoExec is what the request
        ' returns after routing, which can differ, for example OK after a deferred step deletion.
        Dim retornoProcessamento As WFExec.RetornoExecucao
        Dim retornoExec As WFExec.RetornoExecucao

        ' When the component already ran for this step item (as recorded by SaveExecData),
        ' processing is skipped but routing still runs with an OK result. A re-execution then
        ' moves on down the graph without repeating the component's side effects.
        If AtividadeDuplicada(execParams) = False Then
            'processa componentes
            retornoProcessamento = ProcessaComponentes(execParams)

            ' The END trace is conditional and is written whatever the processing result, so a
            ' trace with START and END but no EXECCOMPLETE marks a component that did not finish
            ' OK.
            SaveExecData(execParams, "END", execParams.Origem, execParams.OrigemId, True)

            ' Activities and activity exits are excluded here. Their completion is recorded by
            ' TrataSaidas with the RETURN: list, or by PegaProximaExecucao when it moves on to a
            ' successor.
            If retornoProcessamento.Retorno = WFExec.RetornoExecucao.TpRetorno.OK Then
                If (execParams.Origem <> Constantes.ComponenteProcesso.Atividade) AndAlso _
                   (execParams.Origem <> Constantes.ComponenteProcesso.AtividadeSaida) Then

                    ' Only origins accepted by NeedsTraceInfo get the unconditional EXECCOMPLETE
                    ' record. AtividadeDuplicada later looks for that record to decide whether to
                    ' skip.
                    If NeedsTraceInfo(execParams.Origem) Then
                        SaveExecData(execParams, "EXECCOMPLETE", execParams.Origem, execParams.OrigemId, False)
                    End If
                End If
            End If
        Else
            ' Skipped components report OK so that PreparaEventoSucessor routes them as if they
            ' had just run. For activities, AtividadeDuplicada has already restored the recorded
            ' exits into Saidas.
            retornoProcessamento = New WFExec.RetornoExecucao(WFExec.RetornoExecucao.TpRetorno.OK)

            SaveExecData(execParams, "SKIPPED", execParams.Origem, execParams.OrigemId, True)
        End If

        ' Interact returns the interaction to the caller. Executar recurses, because execParams
        ' now names the successor. ExecDiferida and Vinculado delete the marked step item and
        ' report OK. Fim deletes it, clears pending events and keeps the original result, which
        ' may be Erro.
        Select Case PreparaEventoSucessor(execParams, retornoProcessamento)
            Case WFExec.RetornoExecucao.RetornoEvento.Interact
                retornoExec = retornoProcessamento
            Case WFExec.RetornoExecucao.RetornoEvento.Executar
                ' Recursion depth grows with the number of components chained in one request. The
                ' only limit is the 50-repeat count per event in TestaLoopInfinito.
                retornoExec = Run(execParams)
            Case WFExec.RetornoExecucao.RetornoEvento.ExecDiferida
                DeleteEtapaItem(execParams)
                retornoExec = New WFExec.RetornoExecucao(WFExec.RetornoExecucao.TpRetorno.OK)
            Case WFExec.RetornoExecucao.RetornoEvento.Fim
                ' DeleteEtapaItem throws if pending events still exist for the marked step item,
                ' so it runs before EliminaPendencias has cleared them.
                DeleteEtapaItem(execParams)
                EliminaPendencias(execParams.ItemInfo.ItemProcesso.Id)

                retornoExec = retornoProcessamento

            Case WFExec.RetornoExecucao.RetornoEvento.Vinculado
                ' Vinculado follows a Retomar result with nothing pending to resume. Completion is
                ' recorded unconditionally before the step item is removed.
                SaveExecData(execParams, "EXECCOMPLETE", execParams.Origem, execParams.OrigemId, False)
                DeleteEtapaItem(execParams)
                retornoExec = New WFExec.RetornoExecucao(WFExec.RetornoExecucao.TpRetorno.OK)

            Case Else
                ' Any routing value not listed above is reported as Erro.
                retornoExec = New WFExec.RetornoExecucao(WFExec.RetornoExecucao.TpRetorno.Erro)
        End Select

        Return retornoExec

    End Function

    ''' <summary>
    ''' Grava TraceInfo para Debug
    ''' </summary>
    ''' <param name="execParams">Exec Params</param>
    ''' <param name="TraceMessage">Trace Message</param>
    Private Sub WriteTraceInfo(ByVal execParams As WFExec.ExecParametros, ByVal TraceMessage As String)

        'montando estrutura do Trace
        Dim sbTrace As New System.Text.StringBuilder

        ' The trace text is a title, the message tag (EXECSTART or EXECEND), and the item
        ' description from GetItemDescription.
        sbTrace.AppendLine("Lorvavex Engine Execution Trace")
        sbTrace.AppendFormat("- Trace Message : {0}", TraceMessage)
        sbTrace.AppendLine()

        sbTrace.AppendLine(GetItemDescription(execParams))

        'Gravando Log
        Library.Trace.Write("LORVAVEX EXEC TRACE", sbTrace.ToString())

    End Sub

    ''' <summary>
    ''' Log error message
    ''' </summary>
    ''' <param name="execParams">Exec Params</param>
    ''' <param name="ex">The exception to log info for</param>
    Private Sub LogErrorMessage(ByVal execParams As WFExec.ExecParametros, ByVal ex As Exception)

        'montando estrutura do Trace
        Dim sbTrace As New System.Text.StringBuilder

        ' The description and the full exception text are framed by separator lines so that they
        ' stand apart inside the monitoring event body.
        sbTrace.AppendLine("------------------------------------------------------------------------")

        sbTrace.AppendLine(GetItemDescription(execParams))

        sbTrace.AppendLine("------------------------------------------------------------------------")
        sbTrace.AppendLine(ex.ToString())
        sbTrace.AppendLine("------------------------------------------------------------------------")

        Monitoring.Events.Raise(Monitoring.EventTypes.error, _
                                   "Workflow Exec", _
                                   sbTrace.ToString(), _
                                   Monitoring.EventCodes.WFWorkflow, _
                                   Nothing)

    End Sub

    ''' <summary>
    ''' Builds a multi-line, null-tolerant description of the execution. Every missing level prints
    ''' NULL placeholders in place of its fields, so both the trace and the error log can call it
    ''' with partially built parameters.
    ''' </summary>
    Private Function GetItemDescription(ByVal execParams As WFExec.ExecParametros) As String

        'montando estrutura do Trace
        Dim sbTrace As New System.Text.StringBuilder


        ' The expression parses as (execParams Is Nothing) = False, that is, the parameters exist.
        If execParams Is Nothing = False Then

            If execParams.ItemInfo IsNot Nothing Then

                If execParams.ItemInfo.ItemProcesso IsNot Nothing Then
                    If execParams.ItemInfo.ItemProcesso.Item IsNot Nothing Then
                        ' A null item name prints as empty instead of failing the format.
                        sbTrace.AppendFormat(" ItemName : {0} ", If(execParams.ItemInfo.ItemProcesso.Item.Nome, String.Empty))
                        sbTrace.AppendLine()

                        sbTrace.AppendFormat(" ItemWorkflowId : {0} ", execParams.ItemInfo.ItemProcesso.Item.Id)
                        sbTrace.AppendLine()
                    Else
                        sbTrace.AppendLine(" ItemName : NULL ")
                        sbTrace.AppendLine(" ItemWorkflowId : NULL ")
                    End If

                    sbTrace.AppendFormat(" ItemProcessoId : {0} ", execParams.ItemInfo.ItemProcesso.Id)
                    sbTrace.AppendLine()

                    sbTrace.AppendFormat(" CounterId : {0} ", execParams.ItemInfo.ItemProcesso.CounterId)
                    sbTrace.AppendLine()

                Else
                    sbTrace.AppendLine(" ItemProcessoId : NULL ")
                    sbTrace.AppendLine(" CounterId : NULL ")
                End If


                If execParams.ItemInfo.EtapaItem IsNot Nothing Then
                    sbTrace.AppendFormat(" StepItemId : {0} ", execParams.ItemInfo.EtapaItem.Id)
                    sbTrace.AppendLine()
                Else
                    sbTrace.AppendLine(" StepItemId : NULL ")
                End If

                If execParams.ItemInfo.SubProcessInfo IsNot Nothing Then
                    sbTrace.AppendFormat(" SubProcessId : {0} ", execParams.ItemInfo.SubProcessInfo.Id)
                    sbTrace.AppendLine()
                    sbTrace.AppendFormat(" SubProcessTitle : {0} ", execParams.ItemInfo.SubProcessInfo.Title)
                    sbTrace.AppendLine()
                Else
                    sbTrace.AppendLine(" SubProcessId : NULL ")
                    sbTrace.AppendLine(" SubProcessTitle : NULL ")
                End If

                sbTrace.AppendFormat(" ActivityId : {0} ", execParams.ItemInfo.AtividadeId)
                sbTrace.AppendLine()

            Else
                sbTrace.AppendLine(" ItemName : NULL ")
                sbTrace.AppendLine(" ItemWorkflowId : NULL ")

                sbTrace.AppendLine(" ItemProcessoId : NULL ")
                sbTrace.AppendLine(" CounterId : NULL ")
                sbTrace.AppendLine(" ActivityId : NULL ")
                sbTrace.AppendLine(" StepItemId : NULL ")
                sbTrace.AppendLine(" StepItemIdentifier : NULL ")
            End If

            ' Return codes are the exit ids joined with semicolons. For example, Saidas {4, 7}
            ' prints "ReturnCodes : 4;7".
            If execParams.Saidas IsNot Nothing AndAlso execParams.Saidas.Count > 0 Then
                sbTrace.AppendFormat(" ReturnCodes : {0} ", String.Join(";", execParams.Saidas))
                sbTrace.AppendLine()
            Else
                sbTrace.AppendLine(" ReturnCodes : NULL ")
            End If

            If execParams.Atividades IsNot Nothing AndAlso execParams.Atividades.Count > 0 Then

                Dim sbActs As New System.Text.StringBuilder

                For i As Int32 = 0 To execParams.Atividades.Count - 1
                    ' Each chained activity prints as type code, id and subprocess id. For
                    ' example, type 5, id 30, subprocess 0 gives "5-30-0;".
                    sbActs.AppendFormat("{0}-{1}-{2};", CType(execParams.Atividades(i).Tipo, Int32), execParams.Atividades(i).Id, execParams.Atividades(i).SubProcessId)
                Next

                sbTrace.AppendFormat(" ChainedActivities : {0} ", sbActs.ToString())
                sbTrace.AppendLine()
            Else
                sbTrace.AppendLine(" ChainedActivities : NULL ")
            End If

            sbTrace.AppendFormat(" UserId : {0} ", execParams.UserId)
            sbTrace.AppendLine()

            sbTrace.AppendFormat(" EventId : {0} ", execParams.EventoId)
            sbTrace.AppendLine()

            sbTrace.AppendFormat(" Origin : {0} ", execParams.Origem)
            sbTrace.AppendLine()

            sbTrace.AppendFormat(" OriginId : {0} ", execParams.OrigemId)
            sbTrace.AppendLine()

        Else
            sbTrace.AppendLine(" ItemName : NULL ")
            sbTrace.AppendLine(" ItemWorkflowId : NULL ")

            sbTrace.AppendLine(" ItemProcessoId : NULL ")
            sbTrace.AppendLine(" CounterId : NULL ")
            sbTrace.AppendLine(" ActivityId : NULL ")
            sbTrace.AppendLine(" StepItemId : NULL ")
            sbTrace.AppendLine(" StepItemIdentifier : NULL ")

            sbTrace.AppendLine(" ReturnCodes : NULL ")
            sbTrace.AppendLine(" UserId : NULL ")
            sbTrace.AppendLine(" EventId : NULL ")
            sbTrace.AppendLine(" Origin : NULL ")
            sbTrace.AppendLine(" OriginId : NULL ")
            sbTrace.AppendLine(" ActivityId : NULL ")
        End If

        Return sbTrace.ToString

    End Function

    ''' <summary>
    ''' Counts executions of each event within the current request. The counter lives in
    ''' ExecutedEvents, which ExecutaWF resets, so the limit applies per request and not per item
    ''' lifetime.
    ''' </summary>
    Private Sub TestaLoopInfinito(ByRef execParams As WFExec.ExecParametros)

        ' A VB integer-to-Boolean test: any nonzero event id is counted. An initial request with
        ' EventoId 0 is never counted.
        If execParams.EventoId Then

            Dim eventKey As String
            ' Inside a subprocess the key adds the subprocess id, so the same event in different
            ' subprocess instances is counted separately. For example, event 42 in subprocess 3
            ' uses "42.3", and in the main flow it uses "42".
            If execParams.ItemInfo.SubProcessId = 0 Then
                eventKey = execParams.EventoId.ToString()
            Else
                eventKey = String.Format("{0}.{1}", execParams.EventoId, execParams.ItemInfo.SubProcessId)
            End If

            If execParams.ExecutedEvents Is Nothing Then
                execParams.ExecutedEvents = New Dictionary(Of String, Int32)
            End If

            If execParams.ExecutedEvents.ContainsKey(eventKey) Then
                execParams.ExecutedEvents(eventKey) += 1
            Else
                execParams.ExecutedEvents.Add(eventKey, 1)
            End If

            ' The 51st execution of the same key throws. The exception carries the event id, and
            ' ExecutaWF turns it into Erro with pending events cleared.
            If execParams.ExecutedEvents(eventKey) > 50 Then
                Throw New Exception(String.Format("Execution Halted ! Event {0} might be part of an infinite loop ! Check the process diagram.", execParams.EventoId))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns True only when the caller asked for duplicate skipping, the origin type allows it,
    ''' and the trace shows the component already completed for this step item and subprocess.
    ''' </summary>
    Private Function AtividadeDuplicada(ByRef execParams As WFExec.ExecParametros) As Boolean

        If execParams.SkipDuplicate = False Then Return False

        If CheckSkipEnabled(execParams.Origem) = False Then Return False


        ' Activities look for a recorded return trace (the message filter "RETURN%") instead of
        ' EXECCOMPLETE, because their completion is stored as the list of exits taken.
        If execParams.Origem = Constantes.ComponenteProcesso.Atividade Then

            Dim _lista = ItemExecucao.AcoesExecutadas(execParams.ItemInfo.EtapaItem.Id, execParams.Origem,
                                              execParams.OrigemId, execParams.ItemInfo.SubProcessId, "RETURN%")

            If _lista IsNot Nothing AndAlso _lista.Count > 0 Then

                Dim exec = _lista.FirstOrDefault

                ' These are the exit ids currently defined for the activity. Recorded exits are
                ' checked against them.
                Dim _checked = (From s In AtividadeSaida.List(execParams.OrigemId) Select s.Id).ToArray

                execParams.Saidas.Clear()
                ' Saidas is rebuilt from the first recorded return message, dropping blank and
                ' non-numeric pieces. For example, "RETURN:4;7;" gives {4, 7}.
                execParams.Saidas.AddRange(From rt In exec.Retorno.Replace("RETURN:", "").Split(";"c)
                                                   Where Not String.IsNullOrWhiteSpace(rt) AndAlso IsNumeric(rt)
                                                   Select CType(rt, Int32))

                ' If any recorded exit no longer exists on the activity, Saidas is cleared and the
                ' activity runs again. Otherwise it counts as a duplicate, and the restored Saidas
                ' drive TrataSaidas.
                Dim skip = From ex In execParams.Saidas
                              Where Not _checked.Contains(ex)

                If skip.Any Then
                    execParams.Saidas.Clear()
                    Return False
                Else
                    Return True
                End If

            End If

        Else

            ' Every other skip-enabled origin is a duplicate as soon as an EXECCOMPLETE trace
            ' exists for the same step item, component and subprocess.
            Dim _lista = ItemExecucao.AcoesExecutadas(execParams.ItemInfo.EtapaItem.Id, execParams.Origem,
                                              execParams.OrigemId, execParams.ItemInfo.SubProcessId, "EXECCOMPLETE")

            If _lista.Any Then
                Return True
            End If


        End If

        Return False

    End Function

    ''' <summary>
    ''' Verify if the given Origin (Component Type) accepts checking for already executed event 
    ''' to produce trace messages.
    ''' </summary>
    ''' <param name="origem">The origin type</param>
    ''' <returns>True if the origin accepts the check for already executed events, False if not</returns>
    ''' <remarks>Be aware that it has to be mirrored at the Routine in the DB that is used 
    ''' to determine if the stepitem is still executing.</remarks>
    Private Function CheckSkipEnabled(ByVal origem As Constantes.ComponenteProcesso) As Boolean

        ' The listed structural components return False and are always re-executed. Any other
        ' type, such as an activity, an activity exit or an observer, may be skipped as a
        ' duplicate.
        Select Case origem
            Case Constantes.ComponenteProcesso.DelimitadorInicioPM
                Return False

            Case Constantes.ComponenteProcesso.DDP
                Return False

            Case Constantes.ComponenteProcesso.Etapa
                Return False

            Case Constantes.ComponenteProcesso.Distribuidor
                Return False

            Case Constantes.ComponenteProcesso.MacroAtividade
                Return False

            Case Constantes.ComponenteProcesso.PontoSemVolta
                Return False

            Case Constantes.ComponenteProcesso.FimProcesso
                Return False

            Case Constantes.ComponenteProcesso.Condensador
                Return False

            Case Constantes.ComponenteProcesso.PontoEntrada
                Return False

            Case Constantes.ComponenteProcesso.CancelaItem
                Return False

            Case Constantes.ComponenteProcesso.PontoParada
                Return False

            Case Constantes.ComponenteProcesso.ConditionalGate
                Return False

            Case Constantes.ComponenteProcesso.Atalho
                Return False

            Case Constantes.ComponenteProcesso.Nenhum
                Return False

            Case Else
                Return True
        End Select

    End Function

    Private Function NeedsTraceInfo(origem As Constantes.ComponenteProcesso) As Boolean

        ' Every skip-enabled type needs the completion trace, because that trace is what the
        ' duplicate check reads.
        If CheckSkipEnabled(origem) Then Return True

        Select Case origem
            ' Distributor, process end, condenser and shortcut are not skip-enabled but still get
            ' EXECCOMPLETE written by Run after an OK result.
            Case Constantes.ComponenteProcesso.Distribuidor,
                 Constantes.ComponenteProcesso.FimProcesso,
                 Constantes.ComponenteProcesso.Condensador,
                 Constantes.ComponenteProcesso.Atalho
                Return True

            Case Else
                Return False

        End Select

    End Function

    ''' <summary>
    ''' Sets up the event data to run a new exec request for successors
    ''' </summary>
    ''' <param name="execParams">The original execution params</param>
    ''' <param name="retornoProcessamento">Return value from processing</param>
    ''' <returns>Return value for the Execution request handler</returns>
    ''' <remarks>Will also delete pending executions as needed</remarks>
    Private Function PreparaEventoSucessor(ByRef execParams As WFExec.ExecParametros, ByVal retornoProcessamento As WFExec.RetornoExecucao) As WFExec.RetornoExecucao.RetornoEvento

        Try
            ' Value caches held in the request are cleared before routing, so the successor reads
            ' item values fresh instead of values cached while processing the current component.
            ClearValueCache()

            Select Case retornoProcessamento.Retorno

                ' An error ends routing: pending events are cleared and Run receives Fim, which
                ' deletes the marked step item and returns the Erro result unchanged.
                Case WFExec.RetornoExecucao.TpRetorno.Erro
                    EliminaPendencias(execParams.ItemInfo.ItemProcesso.Id)

                    Return WFExec.RetornoExecucao.RetornoEvento.Fim

                Case WFExec.RetornoExecucao.TpRetorno.Interact
                    ' The activity waiting for the user is recorded in ItemInfo, so the caller
                    ' knows which interaction to show.
                    execParams.ItemInfo.AtividadeId = execParams.OrigemId

                    Return WFExec.RetornoExecucao.RetornoEvento.Interact

                Case WFExec.RetornoExecucao.TpRetorno.Chained
                    ' The first chained activity becomes the current component and the rest are
                    ' stored as pending events. Run then recurses straight into the first one.
                    TrataAtividadesEncadeadas(execParams)

                    Return WFExec.RetornoExecucao.RetornoEvento.Executar

                Case WFExec.RetornoExecucao.TpRetorno.OK
                    ' After an activity or activity exit, chosen exits take priority. Only when
                    ' TrataSaidas reports nothing to route does the ordinary successor lookup run.
                    If execParams.Origem = Constantes.ComponenteProcesso.Atividade OrElse _
                       execParams.Origem = Constantes.ComponenteProcesso.AtividadeSaida Then

                        'se retornou codigos de saída e tem caminhos a tomar, executa
                        If TrataSaidas(execParams) Then
                            Return WFExec.RetornoExecucao.RetornoEvento.Executar
                        End If

                    End If

                    ' A shortcut always routes through TrataAtalhos, which returns True or throws,
                    ' so the ordinary lookup below is not reached for shortcut origins.
                    If execParams.Origem = Constantes.ComponenteProcesso.Atalho Then
                        'check if there are additional shortcut paths to follow
                        If TrataAtalhos(execParams) Then
                            Return WFExec.RetornoExecucao.RetornoEvento.Executar
                        End If
                    End If


                    'procura pelo proximo evento e executa
                    If AssociaEventoSucessor(execParams) Then
                        ' AssociaEventoSucessor has already rewritten execParams, either to the
                        ' first successor or to a resumed pending event, before Run recurses.
                        Return WFExec.RetornoExecucao.RetornoEvento.Executar
                    Else
                        ' With no successor and nothing pending, the branch stops here. Run
                        ' deletes the marked step item and reports OK.
                        Return WFExec.RetornoExecucao.RetornoEvento.ExecDiferida
                    End If

                Case WFExec.RetornoExecucao.TpRetorno.Retomar
                    ' Retomar only resumes pending events (somentePendentes True) and never looks
                    ' up new successors. With nothing pending, Run gets Vinculado.
                    If AssociaEventoSucessor(execParams, True) Then
                        Return WFExec.RetornoExecucao.RetornoEvento.Executar
                    Else
                        Return WFExec.RetornoExecucao.RetornoEvento.Vinculado
                    End If

                Case WFExec.RetornoExecucao.TpRetorno.Ocupado
                    ' A busy result drops the pending events and defers, so nothing further runs
                    ' in this request.
                    EliminaPendencias(execParams.ItemInfo.ItemProcesso.Id)
                    Return WFExec.RetornoExecucao.RetornoEvento.ExecDiferida

                Case Else
                    ' Any other processing result ends routing the same way as an error.
                    EliminaPendencias(execParams.ItemInfo.ItemProcesso.Id)
                    Return WFExec.RetornoExecucao.RetornoEvento.Fim
            End Select

        Finally
            ' Exits and chained activities are cleared after every routing decision, because they
            ' have already been consumed or stored as pending. Without this the next recursion
            ' would see stale exits.
            execParams.Saidas.Clear()
            execParams.Atividades.Clear()

            ' Sets the Status if requested by the event setup
            If execParams.EventoId > 0 Then
                ' EventoId may already have been rewritten to the successor's event, so the status
                ' configured on the event about to run is the one applied.
                Dim eventoInfo As Objects.Evento = Evento.GetInfo(execParams.EventoId)

                If String.IsNullOrWhiteSpace(eventoInfo.Status) = False Then
                    ' Inside a subprocess the status goes on the subprocess record, loaded on
                    ' demand. In the main flow it goes on the workflow item.
                    If execParams.ItemInfo.SubProcessId > 0 Then
                        If execParams.ItemInfo.SubProcessInfo Is Nothing Then execParams.ItemInfo.SubProcessInfo = ItemSubProcess.GetInfo(execParams.ItemInfo.SubProcessId)
                        execParams.ItemInfo.SubProcessInfo.ItemStatus = eventoInfo.Status.Trim
                        ItemSubProcess.Update(execParams.ItemInfo.SubProcessInfo)
                    Else
                        ' The item is reloaded before its status is set, so the update does not
                        ' write back stale fields from the copy held in ItemInfo.
                        execParams.ItemInfo.ItemProcesso.Item = ItemWorkflowAtivo.GetInfo(execParams.ItemInfo.ItemProcesso.Item.Id, Nothing)
                        execParams.ItemInfo.ItemProcesso.Item.Status = eventoInfo.Status.Trim
                        ItemWorkflowAtivo.Update(execParams.ItemInfo.ItemProcesso.Item)
                    End If
                End If
            End If
        End Try

    End Function

    ''' <summary>
    ''' Determine next steps for active exits
    ''' </summary>
    ''' <param name="execParams">Exec Params for this execution</param>
    ''' <returns>True when a new exec event is to be triggered. False if not.</returns>
    Private Function TrataSaidas(ByRef execParams As WFExec.ExecParametros) As Boolean

        ' No exits means nothing to route here, and the caller falls through to the ordinary
        ' successor lookup.
        If execParams.Saidas.Count = 0 Then Return False

        'interação para saída "nenhum"
        If execParams.Saidas.Count = 1 And execParams.Saidas(0) = 0 Then
            ' A single exit of 0 stands for "none": the step item is marked for deletion and no
            ' exit routing happens. The earlier Count check keeps Saidas(0) in range.
            execParams.DeleteEtapaItemId = execParams.ItemInfo.EtapaItem.Id
            Return False
        End If

        ' Fetching exit valid for the case
        Dim _SaidasCurrent = (From s In AtividadeSaida.List(execParams.OrigemId) Select s.Id)

        ' The return message lists only exits still defined on the activity. For example, Saidas
        ' {4, 9} with current exits {4, 5} gives "RETURN:4;".
        Dim sbReturn As New System.Text.StringBuilder
        sbReturn.Append("RETURN:")

        For Each saida In execParams.Saidas
            If _SaidasCurrent.Contains(saida) Then
                sbReturn.AppendFormat("{0};", saida)
            End If
        Next

        'grava pre Trace para execução de Saídas
        If AtividadeDuplicada(execParams) = False Then
            ' The return trace is written only for a first run that matched at least one exit. It
            ' is stored under the activity id held in ItemInfo, which is the record
            ' AtividadeDuplicada reads on re-execution.
            If sbReturn.ToString() <> "RETURN:" Then
                SaveExecData(execParams, sbReturn.ToString(), Constantes.ComponenteProcesso.Atividade, execParams.ItemInfo.AtividadeId, False)
            End If
        End If

        ' Only the first successor of the first exit becomes the current component, and every
        ' other successor is queued. For example, exits 4 (events A and B) and 9 (event C): A runs
        ' now, and B and C become pending with orders 1 and 2.
        Dim macroEval As Boolean = True

        'preparando eventos após Saídas
        Dim listaEventos As New List(Of Objects.EventoPendente)
        For Each saida In execParams.Saidas
            If PegaProximaExecucao(execParams, listaEventos, saida, Constantes.ComponenteProcesso.AtividadeSaida, macroEval) Then
                macroEval = False
            Else
                ' An exit with no outgoing event is a routing error. The exception reaches
                ' ExecutaWF and the request ends as Erro.
                Throw New Exception(String.Format("Event not found for activity exit : {0}", saida))
            End If
        Next

        ' Queued successors are written after all exits are scanned, so their ExecOrder follows
        ' the exit order in Saidas.
        AjustaPendencias(execParams, listaEventos)

        Return True

    End Function

    ''' <summary>
    ''' Follows a shortcut by looking up the events that leave its ParentId under the shortcut type.
    ''' The first event becomes the current component and the others are queued.
    ''' </summary>
    Private Function TrataAtalhos(ByRef execParams As WFExec.ExecParametros) As Boolean

        If execParams.Origem <> Constantes.ComponenteProcesso.Atalho Then
            Return False
        End If

        ' The shortcut definition is loaded by OrigemId. Its ParentId is the component whose
        ' outgoing events are followed.
        Dim atalhoInfo As Objects.Atalho = Atalho.GetInfo(execParams.OrigemId)
        Dim listaEventos As New List(Of Objects.EventoPendente)

        ' A shortcut without a destination throws, naming the shortcut, and the request ends as
        ' Erro.
        If PegaProximaExecucao(execParams, listaEventos, atalhoInfo.ParentId, execParams.Origem, True) = False Then
            Throw New Exception(String.Format("Destination link not found for : {0}[{1}]", atalhoInfo.Nome, atalhoInfo.Id))
        End If

        AjustaPendencias(execParams, listaEventos)

        Return True

    End Function

    ''' <summary>
    ''' Rewrites the exec information in the parameters upon successfully locating the next step (event)
    ''' </summary>
    ''' <param name="execParams">Parameters for the job execution</param>
    ''' <returns>True if successor event was found and information added to the params</returns>
    ''' <remarks>If more than one successor is to be found true is returned and the successors will 
    ''' be created by the caller function, based on the params provided. Failure to locate a 
    ''' successor event will return the method with False</remarks>
    Private Function PegaProximaExecucao(ByRef execParams As WFExec.ExecParametros, ByRef eventosPendentes As List(Of Objects.EventoPendente), ByVal origemId As Int32, ByVal origemTipo As Constantes.ComponenteProcesso, ByVal execSet As Boolean) As Boolean

        'pegando próximo evento
        Dim eventos As IEnumerable(Of Objects.Evento) = Nothing
        ' Integer-to-Boolean test: an origin id of 0 skips the lookup and is treated as no
        ' successor.
        If origemId Then
            eventos = Evento.List(execParams.ItemInfo.ItemProcesso.ProcessoId, origemId, origemTipo, 0, Constantes.ComponenteProcesso.Nenhum)
        End If

        ' False tells the caller no successor exists. TrataSaidas and TrataAtalhos turn that into
        ' an exception, while AssociaEventoSucessor falls back to pending events.
        If eventos Is Nothing OrElse eventos.Count = 0 Then
            ' Routing issue! There should be at least one successor here !
            Return False
        End If


        'executa ou cria pendências de acordo com os eventos sucessores
        For Each ProximoEvento As Objects.Evento In eventos
            ' Only the first event is applied in place, because execSet is reset after the first
            ' pass. Completion of the current component is recorded before Origem is overwritten,
            ' otherwise the trace would be written against the successor.
            If execSet Then
                SaveExecData(execParams, "EXECCOMPLETE", execParams.Origem, execParams.OrigemId, False)

                execParams.Origem = CType(ProximoEvento.SucessorTipo, Int16)
                execParams.OrigemId = ProximoEvento.SucessorId
                execParams.EventoId = ProximoEvento.Id
            Else

                ' Later successors become pending events with a placeholder order of 0.
                ' AjustaPendencias assigns the real order. When execSet was True, OrigemId has
                ' already been rewritten by the first pass, so these entries take that successor's
                ' id as TriggerId.
                Dim _eventoPendente As New Objects.EventoPendente
                With _eventoPendente

                    .ItemProcessoId = execParams.ItemInfo.ItemProcesso.Id
                    .TriggerId = execParams.OrigemId
                    .EtapaItemId = execParams.ItemInfo.EtapaItem.Id
                    ' Building a pending event reads the step from ItemInfo.Etapa, so queued
                    ' successors need that step to be loaded.
                    .EtapaId = execParams.ItemInfo.Etapa.Id
                    .ExecOrder = 0

                    .OrigemTipo = ProximoEvento.SucessorTipo
                    .OrigemId = ProximoEvento.SucessorId
                    .PendingEventId = ProximoEvento.Id
                    ' The subprocess is taken from the current step item, so a queued successor
                    ' resumes in the same subprocess.
                    .SubProcessId = execParams.ItemInfo.EtapaItem.SubProcessId
                End With

                eventosPendentes.Add(_eventoPendente)


            End If
            ' Only sets the first one to The execparams info
            execSet = False
        Next

        ' True means at least one event was found. Whether any were queued shows only in
        ' eventosPendentes.
        Return True
    End Function

    ''' <summary>
    ''' Registers pending events on the Database, clenaing up what couldnt be found 
    ''' as active pending execs.
    ''' </summary>
    ''' <param name="execParams">Parameters used for the execution workflow</param>
    ''' <param name="eventosPendentes">List of events that should happen on the database</param>
    Private Sub AjustaPendencias(ByVal execParams As WFExec.ExecParametros, ByVal eventosPendentes As IEnumerable(Of Objects.EventoPendente))

#Region "Pending Execs"
        ' Integer-to-Boolean test, so an empty list does nothing. New events take orders 1 to n
        ' and the step item's existing pending events are pushed to n+1 onward, so newer branches
        ' run first. For example, existing 1, 2 and 99999 with two new events become 3, 4 and
        ' 99999, and the new ones get 1 and 2.
        If eventosPendentes.Count Then
            Dim index As Integer = eventosPendentes.Count + 1
            Dim pendencia = EventoPendente.List(execParams.ItemInfo.ItemProcesso.Id, execParams.ItemInfo.EtapaItem.Id, "")
            For Each pendente In pendencia
                ' The end-of-process marker keeps its LastEvent order, so it always stays after
                ' every renumbered event.
                If pendente.ExecOrder = LastEvent Then Continue For
                pendente.ExecOrder = index
                EventoPendente.Update(pendente)
                index += 1
            Next

            ' Orders start at 1 and follow list order, matching the numbering assumed when
            ' existing events were shifted up.
            For i As Int32 = 0 To eventosPendentes.Count - 1
                eventosPendentes(i).ExecOrder = i + 1
                EventoPendente.Create(eventosPendentes(i))
            Next
        End If


#End Region
    End Sub

    ''' <summary>
    ''' Associates the successor event to the execution parameters
    ''' </summary>
    ''' <param name="execParams">The parameters to 
    ''' Build the event to successor and triggers the 
    ''' Exec call to workflow</param>
    ''' <param name="somentePendentes">Only resumes pending executions</param>
    ''' <returns>True if an event to execute was found</returns>
    ''' <remarks>Clears out pending executions off the database</remarks>
    Private Function AssociaEventoSucessor(ByRef execParams As WFExec.ExecParametros, _
                                    Optional ByVal somentePendentes As Boolean = False) As Boolean

        ' Conditional gates share the decision's event routing, so their successors are looked up
        ' under the DDP type. The change persists in execParams.
        If execParams.Origem = Constantes.ComponenteProcesso.ConditionalGate Then
            execParams.Origem = Constantes.ComponenteProcesso.DDP
        End If

        Dim _eventosPendentes As New List(Of Objects.EventoPendente)

        Dim _defined As Boolean

        ' When only resuming, no new successor is looked up, _defined stays False and the code
        ' goes straight to the pending events.
        If somentePendentes = False Then
            _defined = PegaProximaExecucao(execParams, _eventosPendentes, execParams.OrigemId, execParams.Origem, True)
        End If

        'criando pendencias, caso existam
        AjustaPendencias(execParams, _eventosPendentes)

#Region "Pending Exec"

        ' A newly found successor takes precedence over older pending events. Any extra successors
        ' were stored just above.
        If _defined = True Then
            Return True
        End If

        'Retomar evento da pendência
        Dim pendencia = EventoPendente.List(execParams.ItemInfo.ItemProcesso.Id, execParams.ItemInfo.EtapaItem.Id, "").FirstOrDefault

        ' A missing row or an id of 0 means nothing is pending for this step item.
        If pendencia Is Nothing OrElse pendencia.Id = 0 Then
            Return False
        End If

        ' The resumed event takes the place of the current component, the same way
        ' PegaProximaExecucao does for a new successor.
        execParams.Origem = CType(pendencia.OrigemTipo, Constantes.ComponenteProcesso)
        execParams.OrigemId = pendencia.OrigemId
        execParams.EventoId = pendencia.PendingEventId

        'identify and set the next subproc if any
        If execParams.ItemInfo.EtapaItem.SubProcessId <> pendencia.SubProcessId Then
            ' The pending event may belong to a different subprocess branch, so the step item is
            ' switched and saved before the event runs.
            execParams.ItemInfo.EtapaItem.SubProcessId = pendencia.SubProcessId
            EtapaItem.Update(execParams.ItemInfo.EtapaItem)
        End If

        ' The pending row is deleted once it is taken, so later resumes cannot run it a second
        ' time.
        EventoPendente.Delete(pendencia.Id)

        Return True
#End Region

    End Function

    ''' <summary>
    ''' Removes per-request item-value caches, identified by two key prefixes. Outside a web request
    ''' there is no cache to clear.
    ''' </summary>
    Private Sub ClearValueCache()
        If Web.HttpContext.Current Is Nothing OrElse Web.HttpContext.Current.Items Is Nothing Then
            Return
        End If

        ' The matching keys are copied to an array first, because removing entries from Items
        ' while enumerating its Keys would fail.
        For Each item In (From c In Web.HttpContext.Current.Items.Keys
                         Where c.ToString.StartsWith("RecValorItem.") Or
                               c.ToString.StartsWith("RVI.ATTACH.") Select c).ToArray

            Web.HttpContext.Current.Items.Remove(item)
        Next

    End Sub

    ''' <summary>
    ''' Turns the activities returned by a chained execution into work. The first becomes the
    ''' current component and the others are queued as pending events that carry the current event
    ''' id and their own subprocess.
    ''' </summary>
    Private Sub TrataAtividadesEncadeadas(ByRef execParams As WFExec.ExecParametros)

        If execParams.Atividades Is Nothing OrElse execParams.Atividades.Count = 0 Then

            ' A Chained result with no activities is a module error. ExecutaAtividade checks the
            ' same condition before returning Chained.
            Throw New Exception("Chained activity not found for execution!")

        End If

        Dim listaEventos As New List(Of Objects.EventoPendente)
        'preparando execução dos eventos encadeados

        For i As Integer = 0 To execParams.Atividades.Count - 1

            If i = 0 Then
                execParams.Origem = execParams.Atividades(i).Tipo
                execParams.OrigemId = execParams.Atividades(i).Id
                ' The subprocess switch here is made only in memory. It is saved when later code
                ' updates the step item.
                execParams.ItemInfo.EtapaItem.SubProcessId = execParams.Atividades(i).SubProcessId

            Else
                Dim _Pendencia As New Objects.EventoPendente()
                _Pendencia.ItemProcessoId = execParams.ItemInfo.ItemProcesso.Id
                ' TriggerId is read after the first activity has been applied, so queued chained
                ' activities record the first chained activity's id.
                _Pendencia.TriggerId = execParams.OrigemId
                _Pendencia.EtapaItemId = execParams.ItemInfo.EtapaItem.Id
                _Pendencia.EtapaId = execParams.ItemInfo.Etapa.Id
                _Pendencia.ExecOrder = 0
                _Pendencia.OrigemTipo = execParams.Atividades(i).Tipo
                _Pendencia.OrigemId = execParams.Atividades(i).Id
                _Pendencia.PendingEventId = execParams.EventoId
                _Pendencia.SubProcessId = execParams.Atividades(i).SubProcessId

                listaEventos.Add(_Pendencia)
            End If

        Next

        ' Queued activities go ahead of the step item's older pending events, in the order
        ' returned by the module.
        AjustaPendencias(execParams, listaEventos)

    End Sub

#End Region


#Region "Validação"

    ''' <summary>
    ''' Dispatches on the origin type. Entry points, macro activities and steps all create a step
    ''' item, decisions and conditional gates share one handler, and unknown types throw.
    ''' </summary>
    Private Function ProcessaComponentes(ByVal execParams As WFExec.ExecParametros) As WFExec.RetornoExecucao

        Select Case execParams.Origem
            Case Constantes.ComponenteProcesso.PontoEntrada,
                Constantes.ComponenteProcesso.MacroAtividade,
                Constantes.ComponenteProcesso.Etapa
                Return ExecutaEtapa(execParams)

            Case Constantes.ComponenteProcesso.AtividadeSaida
                Return ExecutaAtividadeSaida(execParams)

            Case Constantes.ComponenteProcesso.CancelaItem
                Return CancelaItem(execParams)

            Case Constantes.ComponenteProcesso.Condensador
                Return ExecutaCondensador(execParams)

            Case Constantes.ComponenteProcesso.DDP,
                Constantes.ComponenteProcesso.ConditionalGate
                Return ExecutaDecisao(execParams)

            Case Constantes.ComponenteProcesso.Distribuidor
                Return ExecutaDistribuidor(execParams)

            Case Constantes.ComponenteProcesso.FimProcesso
                Return FinalizaItem(execParams)

            Case Constantes.ComponenteProcesso.Observador
                Return ExecutaObservador(execParams)

            Case Constantes.ComponenteProcesso.PontoSemVolta
                Return ExecutaPontoSemVolta(execParams)

            Case Constantes.ComponenteProcesso.Atividade
                Return ExecutaAtividade(execParams)

            Case Constantes.ComponenteProcesso.PontoParada
                Return ExecutaParada(execParams)

            Case Constantes.ComponenteProcesso.Atalho
                Return ExecutaAtalho(execParams)

            Case Else
                Throw New Exception("WFWorkflow event raised by unknown type.")
        End Select

    End Function

    ''' <summary>
    ''' Creates the step item for a step reached by the flow. It refuses when the step is already
    ''' active, skips the process start step, asks for a user when the step needs an assignment, and
    ''' otherwise resolves users, statistics, actions, history and SLA. Any failure returns Erro
    ''' instead of throwing.
    ''' </summary>
    Private Function ExecutaEtapa(ByVal execParams As WFExec.ExecParametros) As WFExec.RetornoExecucao

        Try

            ' 1st check if we have to confirm the entry point!

            Dim onb_EtapaId As Int32

            ' The target step is the origin id itself, except for entry points, which name their
            ' step indirectly.
            onb_EtapaId = execParams.OrigemId

            If execParams.Origem = Constantes.ComponenteProcesso.PontoEntrada Then
                Dim pontoEntrada As Objects.PontoEntrada = Domain.PontoEntrada.GetInfo(execParams.OrigemId)

                If pontoEntrada Is Nothing OrElse pontoEntrada.Id < 1 Then
                    Throw New Exception("Entry point information not found : " & execParams.OrigemId)
                End If

                onb_EtapaId = pontoEntrada.EtapaID

            End If

            ' Validates the step to execute
            If onb_EtapaId <> execParams.ItemInfo.EtapaItem.EtapaId Then
                ' Active step items are checked only when the flow moves to a different step than
                ' the current step item's. Re-entering the same step goes straight on to creating
                ' a new instance.
                Dim stepItemList = EtapaItem.List(execParams.ItemInfo.ItemProcesso.Id,
                                                  onb_EtapaId,
                                                  False,
                                                  0,
                                                  False)

                ' In the main flow (subprocess 0), any active instance of the target step blocks
                ' creation. The current step item is marked for deletion, its end history is
                ' written, and OK is returned without a new step item.
                If stepItemList IsNot Nothing AndAlso stepItemList.Count > 0 AndAlso
                    execParams.ItemInfo.EtapaItem.SubProcessId = 0 Then

                    Monitoring.Events.Raise(Monitoring.EventTypes.info,
                                            "Workflow Exec",
                                            "Skipped step execution (already running) : " & onb_EtapaId,
                                            Monitoring.EventCodes.WFWorkflow)

                    ' Removes the OLD stepitemID from the execParams, 
                    ' This way the current one, associated with the active step will be used, preventing
                    ' the execution exit at the end of the execution.
                    execParams.DeleteEtapaItemId = execParams.ItemInfo.EtapaItem.Id
                    GravaHistoricoFinal(execParams, execParams.ItemInfo.Etapa.Nome)

                    Return New WFExec.RetornoExecucao(WFExec.RetornoExecucao.TpRetorno.OK)
                Else

                    ' Inside a subprocess, only an active instance in the same subprocess counts
                    ' as already running. Other subprocesses may run their own copy of the step.
                    If stepItemList IsNot Nothing AndAlso stepItemList.Any(Function(st) st.SubProcessId = execParams.ItemInfo.EtapaItem.SubProcessId) Then

                        Monitoring.Events.Raise(Monitoring.EventTypes.info,
                                                "Workflow Exec",
                                                "Skipped step execution (already running) : " & onb_EtapaId,
                                                Monitoring.EventCodes.WFWorkflow)

                        ' Removes the OLD stepitemID from the execParams, 
                        ' This way the current one, associated with the active step will be used, preventing
                        ' the execution exit at the end of the execution.
                        execParams.DeleteEtapaItemId = execParams.ItemInfo.EtapaItem.Id
                        GravaHistoricoFinal(execParams, execParams.ItemInfo.Etapa.Nome)

                        Return New WFExec.RetornoExecucao(WFExec.RetornoExecucao.TpRetorno.OK)
                    End If

                End If
            End If
            ' Note: The following code is executed only if the step has no active instances on database
            ' For running SubProcessInstances please refer to the previous return items.

            ' Skips the execution when the step is given as START for the workflow
            If onb_EtapaId = execParams.ItemInfo.Processo.EtaInicial Then
                ' The process start step is never instantiated here, so reaching it returns OK
                ' with nothing created.
                Return (New WFExec.RetornoExecucao(WFExec.RetornoExecucao.TpRetorno.OK))
            End If

            ' Previamente cancels the Running activities on the step
            ' This lets the step recover from a "rollback" condition.
            HistoricoItem.EliminaAtivos(execParams.ItemInfo.ItemProcesso.Item.Id,
                                        onb_EtapaId,
                                        execParams.ItemInfo.EtapaItem.SubProcessId)

            ' The step definition must exist. A missing one throws and is turned into Erro by the
            ' catch below.
            Dim etapaInfo As Objects.EtapaProcesso = EtapaProcesso.GetInfo(onb_EtapaId)

            If etapaInfo Is Nothing OrElse etapaInfo.Id < 1 Then
                Throw New Exception("Step not found : " & onb_EtapaId & " - Execution halted")
            End If


            'se etapa de aprovação, procura uma saída selecionada
            If etapaInfo.Atribuicao And execParams.Saidas.Count = 0 Then
                ' não tem saídas definias, gera uma interação
                Dim InteractResult As New WFExec.RetornoExecucao(WFExec.RetornoExecucao.TpRetorno.Interact)
                ' An assignment step with no selected exit cannot bind a user, so an interaction
                ' is returned for the step under a fixed form key. The chosen value later arrives
                ' in Saidas.
                InteractResult.AddUserInteraction(onb_EtapaId, "{B407BA38-9DCB-44f9-B8D1-F227C76C0097}")
                Monitoring.Events.Raise(Monitoring.EventTypes.info, _
                                        "ExecutaEtapa", _
                                        MngGlossary.GetText("stepwithassignment"), _
                                        Monitoring.EventCodes.WFWorkflow)
                Return InteractResult
            End If


            ' criaEtapaItem is True when the current step item was not already marked for
            ' deletion. For example, DeleteEtapaItemId 0 and current step item 15 give True, and
            ' then DeleteEtapaItemId becomes 15. It decides later whether the previous step gets
            ' its end history.
            Dim criaEtapaItem As Boolean = (execParams.DeleteEtapaItemId <> execParams.ItemInfo.EtapaItem.Id)
            execParams.DeleteEtapaItemId = execParams.ItemInfo.EtapaItem.Id

            'Criando nova etapaItem
            Dim NewStepItemInfo As New Objects.EtapaItem()

            ' The new step item starts with the step's access list, managers and alias, the item
            ' owner as creator, and the current subprocess.
            With NewStepItemInfo
                .EtapaId = onb_EtapaId
                .ItemProcessoId = execParams.ItemInfo.ItemProcesso.Id
                .ListaEdicao = etapaInfo.Acesso
                .UserPriority = 0
                .Gestores = etapaInfo.Gestores
                .UsuCriador = execParams.ItemInfo.ItemProcesso.Item.UsuOwner
                .SubProcessId = execParams.ItemInfo.EtapaItem.SubProcessId
                .ApelidoEtapa = etapaInfo.ApelidoEtapa

                If execParams.Saidas.Count > 0 Then
                    ' For assignment steps, the first exit value is the chosen user and becomes
                    ' the initial bound user.
                    .UsuVinculado = execParams.Saidas(0)
                Else
                    .UsuVinculado = 0
                End If
            End With

            'testa restrições para a criação da etapaItem e vínculo
            VerificaRestricoes(NewStepItemInfo, etapaInfo, execParams.UserId)

            'vinculando etapa caso tenha "exatamente" um usuário
            If NewStepItemInfo.Users.Count = 1 Then NewStepItemInfo.UsuVinculado = NewStepItemInfo.Users(0).UserId

            ' For continuous execution, the step item is bound to the executing user whenever that
            ' user is allowed, which overrides a single-user binding.
            If etapaInfo.ContinuousExec Then
                If NewStepItemInfo.Users.Where(Function(u) u.UserId = execParams.UserId).Any Then
                    NewStepItemInfo.UsuVinculado = execParams.UserId
                End If
            End If

            ' The step item must be created before statistics, actions and history, because they
            ' all refer to the new id.
            Dim newStepItemId As Integer = EtapaItem.Create(NewStepItemInfo)


            'cancelando o item e sai
            If newStepItemId < 1 Then
                ' A creation failure throws inside the Try, so the catch resets the deletion mark
                ' and returns Erro.
                Throw New Exception("StepItem not created ! Execution halted")
            End If

            ' Criando a Estatistica desta EtapaItem
            CriaEstatisticaEtapaItem(NewStepItemInfo, execParams.ItemInfo.Processo.Id, execParams.UserId, newStepItemId)

            'chaining execution && continuous execution : Stores ALL STEPITEMS IN PLACE 
            If etapaInfo.ContinuousExec Then
                ' Step items the executing user can continue on are collected in
                ' ChainedStepItemIds, a list created on first use, so the caller can chain
                ' straight into them.
                If NewStepItemInfo.Users.Where(Function(u) u.UserId = execParams.UserId).Any Then
                    If execParams.ChainedStepItemIds Is Nothing Then
                        execParams.ChainedStepItemIds = New List(Of Integer)
                    End If

                    execParams.ChainedStepItemIds.Add(NewStepItemInfo.Id)

                End If

            End If

            'Disponibilizando outras informações no contexto (application do asp)
            Library.Context.SetContextValue("NextStep", etapaInfo)

            ' Actions run after the step item exists. They may alter or remove it, which is why
            ' the SLA block below reloads it.
            Acao.TrataAcoes(NewStepItemInfo, execParams.ItemInfo)

            ' Grava historico final do item parent, caso seja a execução dele está associada
            ' A ultima etapa executada e finalizada e não a nova
            If execParams.DeleteEtapaItemId > 0 Then
                ' The previous step gets its end history only when this call did the marking.
                ' Because the mark was set just above, the outer condition is False only when the
                ' current step item id is 0.
                If criaEtapaItem Then
                    Dim GonItem As Objects.EtapaItem = EtapaItem.GetInfo(execParams.DeleteEtapaItemId, False)
                    If GonItem IsNot Nothing Then
                        Dim GonEtapa = EtapaProcesso.GetInfo(GonItem.EtapaId)
                        If GonEtapa IsNot Nothing Then
                            GravaHistoricoFinal(execParams, GonEtapa.Nome)
                        End If
                    End If
                End If
            End If

            ' The subprocess-qualified step name is used in the start history so that parallel
            ' subprocess instances can be told apart.
            Dim SPEtapaName = ItemSubProcess.GetSubProcessStepName(NewStepItemInfo.SubProcessId, etapaInfo.Nome)

            ' Wiping runs before the start history is written, so a history wipe configured for
            ' this step leaves the new start entry in place.
            CheckWipeData(execParams.ItemInfo.ItemProcesso.Item.Id, etapaInfo)

            'historico de início de etapa
            HistoricoItem.Create(NewStepItemInfo, execParams.ItemInfo.ItemProcesso, _
                                 String.Format(MngGlossary.GetText("startedstep"), SPEtapaName), _
                                 Constantes.HistoryLogLevel.Essential, _
                                Constantes.ComponenteProcesso.Etapa, _
                                etapaInfo.Id, execParams.EventoId, _
                                 execParams.UserId)

            'verificando SLA atribuído a etapa
            Try

                ' A current step item id of 0 means the item has no step yet. The new step item
                ' then becomes current and the process-level SLA is computed. Otherwise the
                ' step-level SLA is applied to the new step item.
                Dim isProcessSLA As Boolean = (execParams.ItemInfo.EtapaItem.Id = 0)

                If isProcessSLA Then

                    execParams.ItemInfo.EtapaItem = NewStepItemInfo
                    SLAExec.UpdateProcessSLA(execParams.ItemInfo)

                    ItemProcessoAtivo.Update(execParams.ItemInfo.ItemProcesso)

                Else

                    ' The step item is reloaded to pick up changes made by the actions. If it no
                    ' longer exists, the end history is written and OK is returned without SLA
                    ' work.
                    NewStepItemInfo = EtapaItem.GetInfo(NewStepItemInfo.Id)
                    If NewStepItemInfo Is Nothing Then
                        GravaHistoricoFinal(execParams, SPEtapaName)
                        Return New WFExec.RetornoExecucao(WFExec.RetornoExecucao.TpRetorno.OK)
                    End If

                    SLAExec.UpdateStepSLA(NewStepItemInfo, execParams.ItemInfo)

                    EtapaItem.Update(NewStepItemInfo)

                End If

                ' The first SLA definition is dropped. Each remaining one reads its type and value
                ' from the step configuration, for example keys "SLA_3_TYPE" and "SLA_3" for SLA
                ' id 3.
                Dim _stepLimits = EtapaSla.List.Skip(1)


                If _stepLimits IsNot Nothing Then

                    Dim InfoSLA As New WFExec.SLAExecInfo

                    InfoSLA.EtapaId = NewStepItemInfo.EtapaId
                    ' IsProcessSLA tells AtualizaAcoesSLA whether the limits belong to the first
                    ' step of the item or to a later step.
                    InfoSLA.IsProcessSLA = isProcessSLA
                    InfoSLA.SLAValues = New List(Of WFExec.SLAExecInfo.SLAValueDefinition)


                    Dim slaDef As WFExec.SLAExecInfo.SLAValueDefinition
                    For Each limit In _stepLimits

                        slaDef.SLAId = limit.Id

                        slaDef.SLAType = CType(etapaInfo.GetConfig(String.Format("SLA_{0}_TYPE", slaDef.SLAId), 0S), Constantes.TipoPrazo)
                        slaDef.SLAValue = CType(etapaInfo.GetConfig(String.Format("SLA_{0}", slaDef.SLAId), String.Empty), String)

                        InfoSLA.SLAValues.Add(slaDef)

                    Next

                    'apenas um SLA para preparar a execução, será executado depois da execução dos chained e das ações
                    SLAExec.AtualizaAcoesSLA(execParams.ItemInfo, NewStepItemInfo, InfoSLA)

                End If
            Catch ex As Exception
                ' SLA failures are logged under "Lorvavex.Etapa.SLA" and do not fail the step.
                Monitoring.Events.Raise(Monitoring.EventTypes.error, _
                                    "Lorvavex.Etapa.SLA", _
                                    ex.ToString, _
                                    Monitoring.EventCodes.LorvavexSteps)
            End Try

            'historico de usuário vinculado
            If NewStepItemInfo.UsuVinculado Then HistoricoUsuarioVinculado(NewStepItemInfo, execParams.ItemInfo.ItemProcesso)


            'Tudo ok
            Return New WFExec.RetornoExecucao(WFExec.RetornoExecucao.TpRetorno.OK)

        Catch ex As Exception

            ' The deletion mark set earlier is removed again, so the Fim routing that follows an
            ' Erro does not delete the step item that was current.
            If execParams.DeleteEtapaItemId = execParams.ItemInfo.EtapaItem.Id Then
                execParams.DeleteEtapaItemId = 0
            End If

            ' The error message repeats the identity fields inline instead of calling
            ' GetItemDescription, so it reads ItemProcesso.Item without null checks.
            Dim sbMsg As New System.Text.StringBuilder("ExecutaEtapa")

            sbMsg.AppendFormat(" ItemName : {0} ", execParams.ItemInfo.ItemProcesso.Item.Nome)
            sbMsg.AppendFormat(" ItemWorkflowId : {0} ", execParams.ItemInfo.ItemProcesso.Item.Id)
            sbMsg.AppendFormat(" ItemProcessoId : {0} ", execParams.ItemInfo.ItemProcesso.Id)
            sbMsg.AppendFormat(" CounterId : {0} ", execParams.ItemInfo.ItemProcesso.CounterId)
            sbMsg.AppendFormat(" UserId : {0} ", execParams.UserId)
            sbMsg.AppendFormat(" EventoId : {0} ", execParams.EventoId)
            sbMsg.AppendFormat(" Origem : {0} ", execParams.Origem)
            sbMsg.AppendFormat(" OrigemId : {0} ", execParams.OrigemId)
            sbMsg.AppendLine(ex.ToString())

            Monitoring.Events.Raise(Monitoring.EventTypes.error, _
                                    "Workflow Exec", _
                                    sbMsg.ToString(), _
                                    Monitoring.EventCodes.WFWorkflow)

            'foi um erro -> cancela o item
            Return New WFExec.RetornoExecucao(WFExec.RetornoExecucao.TpRetorno.Erro)

        End Try
    End Function

    ''' <summary>
    ''' Calls stepItem checkwipe to clear specific exec data such as history of the item
    ''' </summary>
    ''' <param name="itemWorkflowId">Item workflow ID</param>
    ''' <param name="infoEtapaProcesso">Step definition</param>
    Public Sub CheckWipeData(ByVal itemWorkflowId As Int32, ByVal infoEtapaProcesso As Objects.EtapaProcesso)
        ' Wiping needs both the global setting and the step's own flags. History and attachments
        ' are controlled separately.
        If Library.Settings.GetSetting(Of Boolean)("Lorvavex.Steps.AllowWipeExecData", False) Then
            If infoEtapaProcesso.DelStepHistory Then
                EtapaProcesso.DeleteItemHistory(itemWorkflowId, infoEtapaProcesso.Id)
            End If

            If infoEtapaProcesso.DelStepAttachments Then
                EtapaProcesso.DeleteItemAttachments(itemWorkflowId, infoEtapaProcesso.Id)
            End If
        End If
    End Sub


    ''' <summary>
    ''' Writes a Verbose history entry attributed to the bound user. Step items with no bound user
    ''' (0) get no entry.
    ''' </summary>
    Friend Sub HistoricoUsuarioVinculado(ByVal etapaItemInfo As Objects.EtapaItem, ByVal itemProcessoInfo As Interfaces.IWItemProcesso)
        If etapaItemInfo.UsuVinculado <> 0 Then
            HistoricoItem.Create(etapaItemInfo, itemProcessoInfo, MngGlossary.GetText("usrattached"), Constantes.HistoryLogLevel.Verbose, Constantes.ComponenteProcesso.Etapa, etapaItemInfo.EtapaId, 0, etapaItemInfo.UsuVinculado)
        End If
    End Sub

    ''' <summary>
    ''' Fills etapaItem.Users through a cascade in which each stage runs only if the stages before
    ''' it, after exclusions, produced no users. The order is item-specific access, user
    ''' restrictions, bound or derived user, step access list filtered by role restrictions, and
    ''' finally the step managers.
    ''' </summary>
    Public Sub VerificaRestricoes(ByRef etapaItem As Objects.EtapaItem, ByVal etapa As Objects.EtapaProcesso, ByVal userExec As Int32)

        ' Users is replaced, never merged, so any previous editors are discarded and recomputed
        ' from scratch.
        etapaItem.Users = New List(Of Objects.EtapaItemEditors)

#Region "Acessos / Restrições do Item"
        ' These field names are passed to the item loader so that the access and restriction
        ' collections used by the checks below are loaded.
        Dim Datafields As New List(Of String)
        Datafields.Add("Acessos(0).EtapaId")
        Datafields.Add("Restricoes(0).AcaoId")

        ' Access and restrictions are read from the stored item process, not from the copy in
        ' ItemInfo.
        Dim dadosItem As ItemProcesso = ItemProcessoAtivo.GetInfo(etapaItem.ItemProcessoId, Datafields)

        TestaAcessosItem(etapaItem, dadosItem)

        TrataExclusoes(etapaItem)

#End Region

        If etapaItem.Users.Any = False Then
            'Não encontrado acesso específico do item, prosseguindo com as restrições de usuários

            TestaRestricoesUsuario(etapaItem, dadosItem)

            TrataExclusoes(etapaItem)

            If etapaItem.Users.Any = False Then
                'verificando usuarios ligados a etapa

                TestaVinculoUsuario(etapaItem, etapa, userExec, dadosItem.Item.Id, dadosItem.Item.UsuOwner)

                TrataExclusoes(etapaItem)

                If etapaItem.Users.Any = False Then
                    'não existem restrições definidas -> lista de acesso prevalece. Caso não haja lista de acesso,
                    'a etapa recebe status de bloqueio quando ficar sem usuários configurados ("estamos aguardando ...")

                    TestaListaAcesso(etapaItem, dadosItem, GetAllUsers(etapaItem.ListaEdicao))

                    TrataExclusoes(etapaItem)

                    If etapaItem.Users.Any = False Then

                        ' Managers are the last resort. If exclusions leave some of them, an
                        ' informational event is raised and the cascade ends.
                        AddUsuarios(etapaItem, GetAllUsers(etapa.Gestores))

                        TrataExclusoes(etapaItem)

                        If etapaItem.Users.Any Then
                            'a lista de acesso está definida e nenhum usuário passou nas restrições
                            Monitoring.Events.Raise(Monitoring.EventTypes.info, _
                                                "TestaListaAcesso", _
                                                String.Format(MngGlossary.GetText("groupNotValidToStep"), etapa.Nome), _
                                                Monitoring.EventCodes.WFWorkflow, _
                                                Nothing)

                            Return
                        Else
                            ' If exclusions removed every manager, they are added again without
                            ' filtering, so the step item is not left without users.
                            AddUsuarios(etapaItem, GetAllUsers(etapa.Gestores))
                            'a lista de acesso existe, ou seja, somente é possível gerar um bloqueio caso não exista um gestor
                        End If
                    End If
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Removes users listed as excluded for this item process, step and subprocess. The loop runs
    ''' backwards so that RemoveAt does not shift entries not yet visited.
    ''' </summary>
    Private Sub TrataExclusoes(ByRef etapaItem As Objects.EtapaItem)

        If etapaItem.Users.Any = False Then Exit Sub

        Dim _listaExclusao = ItemExclusao.List(etapaItem.ItemProcessoId, etapaItem.EtapaId, etapaItem.SubProcessId)

        If Not _listaExclusao.Any Then Exit Sub

        For i As Integer = etapaItem.Users.Count - 1 To 0 Step -1
            Dim userId As Integer = etapaItem.Users(i).UserId

            Dim x = From u In _listaExclusao
                    Where u.UserId = userId

            If Not x.Select(Function(u) u).Any() Then Continue For

            etapaItem.Users.RemoveAt(i)

        Next

    End Sub
    ''' <summary>
    ''' Applies item-specific access for the step. Ordinary entries become the edit list and users,
    ''' while "MNG!" entries replace the step item's managers.
    ''' </summary>
    Private Sub TestaAcessosItem(ByRef etapaItem As Objects.EtapaItem, ByVal dadosItem As ItemProcesso)

        'verificando acesso do item relacionado a etapa em execução

        Dim listaAcesso As New List(Of Objects.ItemAcesso)

        Dim etapaId As Int32 = etapaItem.EtapaId
        Dim subProcessId As Int32 = etapaItem.SubProcessId

        If dadosItem.Acessos IsNot Nothing AndAlso dadosItem.Acessos.Any Then

            ' Subprocess matching: an entry applies if either side is 0 or the ids are equal. With
            ' subprocess 5, entries for 0 and 5 apply and an entry for 7 does not.
            listaAcesso = (From acessos In dadosItem.Acessos
                           Where Not acessos.Acesso.StartsWith("MNG!") AndAlso
                                 acessos.EtapaId = etapaId AndAlso
                                 (subProcessId = 0 OrElse acessos.SubProcessId = 0 OrElse acessos.SubProcessId = subProcessId)
                           Select acessos).ToList


            Dim filtroGestao = From acessos In dadosItem.Acessos
                               Where acessos.Acesso.StartsWith("MNG!") AndAlso
                                     acessos.EtapaId = etapaId AndAlso
                                     (subProcessId = 0 OrElse acessos.SubProcessId = 0 OrElse acessos.SubProcessId = subProcessId)
                               Select acessos

            ' Only the newest manager entry (highest Id) counts. The four-character prefix is cut
            ' off and duplicates are dropped, so "MNG!12;p3;12" gives "12;p3".
            Dim gestorItem = (From acessos In filtroGestao
                              Order By acessos.Id Descending).FirstOrDefault()

            If IsNothing(gestorItem) = False AndAlso String.IsNullOrWhiteSpace(gestorItem.Acesso) = False Then
                Dim Gestores As New List(Of String)

                For Each _gestor In gestorItem.Acesso.Substring(4).Split(";"c)
                    If String.IsNullOrWhiteSpace(_gestor) = False AndAlso Gestores.Contains(_gestor) = False Then
                        Gestores.Add(_gestor)
                    End If
                Next

                If Gestores IsNot Nothing AndAlso Gestores.Any Then
                    etapaItem.Gestores = String.Join(";", Gestores)
                End If
            End If
        End If

        ' Access tokens from all matching entries are merged without duplicates into ListaEdicao.
        ' The user list is then resolved from the raw entries by AddUserList.
        If listaAcesso.Any Then

            Dim Acessos As New List(Of String)

            For Each _acesso In (From a In listaAcesso Select a.Acesso)
                If String.IsNullOrWhiteSpace(_acesso) = False Then
                    If _acesso.Contains(";") Then
                        Dim arrAcesso = _acesso.Split(";"c)
                        For Each id In arrAcesso
                            If String.IsNullOrWhiteSpace(id) = False AndAlso Acessos.Contains(id) = False Then
                                Acessos.Add(id)
                            End If
                        Next
                    Else
                        If Acessos.Contains(_acesso) = False Then
                            Acessos.Add(_acesso)
                        End If
                    End If

                    ' ListaEdicao is rewritten after each entry, so it ends up holding the full
                    ' merged list.
                    If Acessos.Any Then
                        etapaItem.ListaEdicao = String.Join(";", Acessos)
                    End If
                End If
            Next

            AddUserList(etapaItem, listaAcesso)
        End If

    End Sub
    ''' <summary>
    ''' Tokens starting with "u" in this step's restrictions are user ids and are collected once
    ''' each. For example, "u12;p3;u7;u12" gives 12 and 7, and other tokens are ignored.
    ''' </summary>
    Private Sub TestaRestricoesUsuario(ByRef etapaItem As Objects.EtapaItem, ByVal dadosItem As ItemProcesso)

        Dim etapaId As Int32 = etapaItem.EtapaId
        Dim subProcessId As Int32 = etapaItem.SubProcessId

        Dim listaRestricao As New List(Of Objects.ItemRestricao)

        If dadosItem.Restricoes IsNot Nothing AndAlso dadosItem.Restricoes.Any Then
            listaRestricao = (From rest In dadosItem.Restricoes _
                              Where rest.AcaoTipo = Constantes.ComponenteProcesso.Etapa AndAlso _
                                    rest.AcaoId = etapaId AndAlso
                                    (subProcessId = 0 OrElse rest.SubProcessId = 0 OrElse rest.SubProcessId = subProcessId)
                              Select rest).ToList()
        End If

        Dim Users As New List(Of Integer)
        If listaRestricao.Any Then

            Dim _restricao As String()
            Dim idUser As Int32
            For Each item In listaRestricao
                If String.IsNullOrWhiteSpace(item.Restricao) Then Continue For

                _restricao = item.Restricao.Split(";"c)

                For i As Integer = 0 To UBound(_restricao)
                    Dim str As String = _restricao(i)
                    If String.IsNullOrWhiteSpace(str) Then Continue For

                    If str.StartsWith("u") = False Then Continue For

                    ' Every "u" is removed before conversion, so the rest of the token must be
                    ' numeric or CInt throws.
                    idUser = CInt(str.Replace("u", ""))
                    If Users.Contains(idUser) Then Continue For

                    Users.Add(CInt(idUser))
                Next
            Next
        End If

        If Users.Any Then
            AddUsuarios(etapaItem, Users)
        End If

    End Sub
    ''' <summary>
    ''' Picks a single user from the first rule that yields a nonzero id: the step item's existing
    ''' binding, the executing user, the step's last executor, the item owner, or the executor of
    ''' the step named in the access string.
    ''' </summary>
    Private Sub TestaVinculoUsuario(ByRef etapaItem As Objects.EtapaItem, ByVal etapa As Objects.EtapaProcesso, ByVal userExec As Int32, ByVal itemWorkflowId As Int32, ByVal itemOwner As Int32)

        Dim vinculado As Int32 = 0

        ' Integer-to-Boolean test: any nonzero bound user counts as already set.
        If etapaItem.UsuVinculado Then
            'stepItem foi criada com usuário vinculado
            vinculado = etapaItem.UsuVinculado
        End If

        If vinculado.Equals(0) AndAlso etapa.TipoEtapa = Constantes.TipoEtapa.Executor Then
            'usuário definido pelo executor
            vinculado = userExec
        End If

        If vinculado.Equals(0) AndAlso etapa.TipoEtapa = Constantes.TipoEtapa.Historico Then
            'etapa com histórico -> último executor
            vinculado = GetExecutor(itemWorkflowId, etapaItem.EtapaId)
        End If

        If vinculado.Equals(0) AndAlso etapa.TipoEtapa = Constantes.TipoEtapa.Dono Then
            'etapa associada ao dono do item
            vinculado = itemOwner
        End If

        ' An access string made of the marker constant followed by a step id means the executor of
        ' that other step. The marker is removed and the rest is converted to the step id.
        If vinculado.Equals(0) AndAlso etapa.Acesso.StartsWith(Constantes.AgentesProcesso.AcessoExecEtapa) Then
            'acesso definido pelo executor da etapa
            vinculado = GetExecutor(itemWorkflowId, CInt(etapa.Acesso.Replace(Constantes.AgentesProcesso.AcessoExecEtapa, "")))
        End If

        ' A result of 0 adds nobody, and the cascade in VerificaRestricoes moves on to the access
        ' list.
        If vinculado Then
            Dim Restricao As New Objects.EtapaItemEditors()
            With Restricao
                .UserId = vinculado
                .EtapaItem = etapaItem
            End With

            etapaItem.Users.Add(Restricao)
        End If
    End Sub

    ''' <summary>
    ''' Starts from the users of the access list and keeps only those belonging to every role in
    ''' this step's numeric restrictions. For example, users {1, 2, 3} with restrictions "10;11"
    ''' keep only the users in both roles 10 and 11.
    ''' </summary>
    Private Sub TestaListaAcesso(ByRef etapaItem As Objects.EtapaItem, ByVal dadosItem As ItemProcesso, ByVal allUserIds As List(Of Integer))

        Dim etapaId As Int32 = etapaItem.EtapaId
        Dim subProcessId As Int32 = etapaItem.SubProcessId

        Dim listaRestricao As New List(Of Objects.ItemRestricao)

        If dadosItem.Restricoes IsNot Nothing AndAlso dadosItem.Restricoes.Any Then
            listaRestricao = (From rest In dadosItem.Restricoes _
                              Where rest.AcaoTipo = Constantes.ComponenteProcesso.Etapa AndAlso _
                                    rest.AcaoId = etapaId AndAlso
                                    (subProcessId = 0 OrElse rest.SubProcessId = 0 OrElse rest.SubProcessId = subProcessId)
                              Select rest).ToList()
        End If

        Dim Users As New List(Of Int32)

        If allUserIds IsNot Nothing AndAlso allUserIds.Any Then
            Users.AddRange(allUserIds)
        End If

        If listaRestricao.Any Then

            Dim userRestricoes As New List(Of Int32)
            Dim RestrStr As String()

            For Each item In listaRestricao
                If String.IsNullOrWhiteSpace(item.Restricao) Then Continue For

                RestrStr = item.Restricao.Split(";"c)

                For idx As Int32 = 0 To UBound(RestrStr)
                    If String.IsNullOrWhiteSpace(RestrStr(idx)) Then Continue For

                    ' Non-numeric tokens, such as the "u" user entries handled by
                    ' TestaRestricoesUsuario, are skipped, and numeric ones are kept once each.
                    If IsNumeric(RestrStr(idx)) = False OrElse userRestricoes.Contains(CInt(RestrStr(idx))) Then Continue For

                    userRestricoes.Add(CInt(RestrStr(idx)))
                Next

            Next

            'se a lista de acesso estiver vazia, assume toda a hierarquia do primeiro grupo/usuario
            If Users.Any = False Then

                ' With an empty access list, candidates come from the first restriction id whose
                ' expansion yields any users. The loop stops as soon as Users is non-empty.
                For Each id As Int32 In userRestricoes
                    If Users.Any Then Exit For

                    Users = GetAllUsers(String.Format("{0};", id))
                Next
            End If

            Dim validos As New List(Of Int32)
            ' The restriction ids are joined with semicolons into one string for the
            ' role-membership check.
            Dim restrString = String.Join(";", userRestricoes.ToArray)

            For Each userNext As Int32 In Users
                If AccessManagement.Security.IsUserInAllRoles(userNext, restrString) AndAlso Not validos.Contains(userNext) Then
                    validos.Add(userNext)
                End If
            Next

            Users.Clear()
            Users.AddRange(validos)

        End If

        ' Users that survive the filter become editors. An empty result leaves the step item for
        ' the manager stage.
        If Users.Any Then
            AddUsuarios(etapaItem, Users)

        End If

    End Sub

    ''' <summary>
    ''' Joins the non-manager access entries with trailing semicolons and resolves the users. For
    ''' example, "12;p3" and "7" give "12;p3;7;".
    ''' </summary>
    Private Sub AddUserList(ByRef etapaItem As Objects.EtapaItem, ByVal acessos As List(Of Objects.ItemAcesso))
        Dim ListaAcesso As String = String.Empty
        For i As Int32 = 0 To acessos.Count - 1
            If acessos(i).Acesso.StartsWith("MNG!") = False Then
                ListaAcesso &= acessos(i).Acesso & ";"
            End If
        Next

        Dim usuarios As List(Of Int32) = GetAllUsers(ListaAcesso)

        AddUsuarios(etapaItem, usuarios)
    End Sub
    ''' <summary>
    ''' Appends one editor per id without removing duplicates, so callers depend on TrataExclusoes
    ''' and on their own distinct lists. Users must already be initialised, which VerificaRestricoes
    ''' does.
    ''' </summary>
    Public Sub AddUsuarios(ByRef etapaItem As Objects.EtapaItem, ByVal usuarios As List(Of Int32))

        For i As Int32 = 0 To usuarios.Count - 1

            Dim Restricao As New Objects.EtapaItemEditors()

            With Restricao
                .UserId = usuarios(i)
                .EtapaItem = etapaItem
            End With

            etapaItem.Users.Add(Restricao)
        Next

    End Sub

    ''' <summary>
    ''' Expands an access string into user ids. If any group token ("p" prefix) contains the
    ''' registered-users role, or a numeric token is that role's id, an empty list is returned
    ''' instead of expanding.
    ''' </summary>
    Public Function GetAllUsers(ByVal ListaAcesso As String) As List(Of Int32)
        Dim usuarios As List(Of Int32)
        Dim acessos As String() = ListaAcesso.Split(";"c)

        If acessos Is Nothing Then
            Return New List(Of Int32)
        End If

        For Each acesso In acessos

            ' "p" tokens are groups. Every "p" is removed before conversion, so the rest must be
            ' numeric.
            If acesso.StartsWith("p") Then
                'todos os users de um grupo
                For Each role In AccessManagement.RoleManager.RoleGroupManagement.ListRolesinGroup(CInt(acesso.Replace("p", "")))
                    If role.Id = Constantes.SpecialRoles.RegisteredUsers Then

                        usuarios = New List(Of Int32)

                        Return usuarios
                    End If
                Next
            ElseIf acesso <> "" AndAlso IsNumeric(acesso) AndAlso CInt(acesso) = Constantes.SpecialRoles.RegisteredUsers Then
                usuarios = New List(Of Int32)

                Return usuarios
            End If
        Next

        ' The whole original string, not individual tokens, is passed to the security service for
        ' resolution.
        Return AccessManagement.Security.GetUserIds(ListaAcesso).ToList()
    End Function
    ''' <summary>
    ''' Unbinds a step item: it clears the bound user, resets the edit list to the step's access,
    ''' reruns the user cascade as the given user and saves. Missing or invalid ids do nothing.
    ''' </summary>
    Public Sub DesvinculaEtapaItem(ByVal etapaItemId As Int32, ByVal UserId As Integer)
        Dim etapaItemInfo As Objects.EtapaItem = EtapaItem.GetInfo(etapaItemId, False)
        If etapaItemInfo IsNot Nothing AndAlso etapaItemInfo.Id >= 1 Then

            Dim etapa As Objects.EtapaProcesso = EtapaProcesso.GetInfo(etapaItemInfo.EtapaId, Nothing)

            etapaItemInfo.UsuVinculado = 0
            etapaItemInfo.ListaEdicao = etapa.Acesso

            VerificaRestricoes(etapaItemInfo, etapa, UserId)

            EtapaItem.Update(etapaItemInfo)
        End If
    End Sub
    ''' <summary>
    ''' Opens the statistics record for a new step item, with the start time set to now and both
    ''' durations at zero. CalculaEstatistica finds it again by step item id and closes it when the
    ''' step item is deleted.
    ''' </summary>
    Private Sub CriaEstatisticaEtapaItem(ByVal novaEtapaItem As Objects.EtapaItem, _
                                        ByVal processoId As Int32, ByVal userId As Integer, _
                                        ByVal itemEtapaId As Integer)
        'criando Estatística para a Etapa

        Dim estatisticaInfo As New Objects.EstatisticaEtapa()
        With estatisticaInfo
            .Processo = Processo.GetInfo(processoId)
            .ItemProcessoId = novaEtapaItem.ItemProcessoId
            .Etapa = EtapaProcesso.GetInfo(novaEtapaItem.EtapaId, Nothing)
            .Inicio = Now

            .PrazoFull = 0
            .PrazoReal = 0

            .Executor = userId
            .ItemEtapaId = itemEtapaId
            .NomeExecutor = Estatistica.GetUserName(userId)
        End With
        EstatisticaEtapa.Create(estatisticaInfo)

    End Sub

#End Region


#Region "Componentes - Implementações"

    ''' <summary>
    ''' Handles decision points. Decisions needing a signature ask for an interaction, except when
    ''' the origin is a conditional gate. Otherwise the decision is recorded, the step item's
    ''' subprocess is realigned, and acceptance may wait for a quorum of distinct users.
    ''' </summary>
    Private Function ExecutaDecisao(ByVal execParams As WFExec.ExecParametros) As WFExec.RetornoExecucao

        Dim decisaoInfo As Objects.Decisao = Decisao.GetInfo(execParams.OrigemId)

        If decisaoInfo.Assinar = True And execParams.Origem <> Constantes.ComponenteProcesso.ConditionalGate Then

            Dim InteractResult As New WFExec.RetornoExecucao(WFExec.RetornoExecucao.TpRetorno.Interact)
            ' A signature form key is attached to the decision id. No history is written until the
            ' decision is confirmed.
            InteractResult.AddUserInteraction(decisaoInfo.Id, "B4AA1704-C8B5-46ae-8E70-CE00253EE023")

            Return InteractResult
        Else

            HistoricoItem.Create(execParams.ItemInfo.EtapaItem, execParams.ItemInfo.ItemProcesso,
                                 decisaoInfo.Nome, Constantes.HistoryLogLevel.Essential, execParams.Origem,
                                 execParams.OrigemId, execParams.EventoId, execParams.UserId)


            ' Attempts to clean the sub-process id for the step, in case of the entry on a decision.
            ' This case assumes the situation in which a process enters in a Subworkflows
            ' Class and the flow is not finished on the same activity instance.

            If execParams.ItemInfo.EtapaItem.BaseSubProcess AndAlso
                execParams.ItemInfo.EtapaItem.BaseSubProcess <> execParams.ItemInfo.EtapaItem.SubProcessId Then

                ' The step item returns to its recorded base subprocess when the flow reaches a
                ' decision in a different one. For example, base 4 and current 6 give current 4,
                ' saved.
                execParams.ItemInfo.EtapaItem.SubProcessId = execParams.ItemInfo.EtapaItem.BaseSubProcess

                EtapaItem.Update(execParams.ItemInfo.EtapaItem)

            ElseIf execParams.ItemInfo.EtapaItem.BaseSubProcess = 0 And execParams.ItemInfo.EtapaItem.SubProcessId Then

                ' With no base recorded and a subprocess active, the current subprocess becomes
                ' the base. For example, base 0 and current 4 give base 4.
                execParams.ItemInfo.EtapaItem.BaseSubProcess = execParams.ItemInfo.EtapaItem.SubProcessId

                EtapaItem.Update(execParams.ItemInfo.EtapaItem)

            End If


            ' A decision needing at most one user is accepted at once by the executing user.
            If decisaoInfo.QtdUsers <= 1 Then
                Return RetornaDecisaoOK(decisaoInfo, execParams)
            End If

            'verificando quantos usuários já tomaram a decisão
            'verificando os usuarios já executados para o mesmo ponto de decisão
            Dim ListaHistorico = HistoricoItem.List(execParams.ItemInfo.ItemProcesso.Item.Id, -1, execParams.ItemInfo.EtapaItem.Id, -1, -1, False, Constantes.HistoryLogLevel.Important)

            Dim ItemFinalizado As Boolean = True
            Dim UserCont As Int32 = 0
            Dim UsersExec As New List(Of Int32)

            ' Counts distinct executors in Important history on this step item for this decision.
            ' DDP history for any other decision sets ItemFinalizado to False. For example,
            ' QtdUsers 3 and entries by users 5, 5 and 8 give a count of 2, which is not enough.
            For Each Historico As Objects.HistoricoItem In ListaHistorico
                If Historico.TipoAcao = Constantes.ComponenteProcesso.DDP Then

                    If Historico.AcaoId <> execParams.OrigemId Then
                        ItemFinalizado = False
                    Else
                        If UsersExec.Contains(Historico.UsrExecutor) = False Then
                            'guarda os usuários distintos que tomaram a decisão
                            UserCont += 1
                            UsersExec.Add(Historico.UsrExecutor)
                        End If
                    End If

                End If
            Next

            'finaliza o item caso todos os usuários requeridos possam tomar a decisão
            If UserCont >= decisaoInfo.QtdUsers Then
                ' Once enough distinct users have decided, the decision is accepted for the
                ' current user.
                Return RetornaDecisaoOK(decisaoInfo, execParams)
            End If

            ' The step item is reloaded with its editors, because the count of remaining editors
            ' decides whether the decision can be forced.
            Dim CurrentEtapaItem = EtapaItem.GetInfo(execParams.ItemInfo.EtapaItem.Id, True)

            'Desvinculando item conforme parâmetro de ação
            If CurrentEtapaItem.Users.Count = 1 And ItemFinalizado Then
                ' A single remaining editor with no other decisions in the history accepts the
                ' decision, so the item does not wait on a quorum it cannot reach.
                Return RetornaDecisaoOK(decisaoInfo, execParams)

            Else
                If CurrentEtapaItem.Users.Count = 1 Then
                    Monitoring.Events.Raise(Monitoring.EventTypes.info, _
                    "Workflow Exec", _
                    String.Format(MngGlossary.GetText("frozenitem"), execParams.ItemInfo.ItemProcesso.Item.Nome), _
                    Monitoring.EventCodes.WFWorkflow, _
                    Nothing)
                End If

                ' The current user is removed from the editors so they cannot decide twice, the
                ' binding is cleared, and Ocupado stops routing. ExecutaWF then clears pending
                ' events.
                For j As Integer = 0 To CurrentEtapaItem.Users.Count - 1
                    If CurrentEtapaItem.Users(j).UserId = execParams.UserId Then
                        EtapaItemEditors.Delete(CurrentEtapaItem.Users(j).Id)
                        Exit For
                    End If
                Next

                execParams.ItemInfo.EtapaItem.UsuVinculado = 0
                EtapaItem.Update(execParams.ItemInfo.EtapaItem)

                Return (New WFExec.RetornoExecucao(WFExec.RetornoExecucao.TpRetorno.Ocupado))
            End If

        End If

    End Function

    ''' <summary>
    ''' Accepting a decision binds the step item to the deciding user, writing the attach history
    ''' only when the binding changes, and applies the decision's status to the reloaded workflow
    ''' item.
    ''' </summary>
    Private Function RetornaDecisaoOK(decisaoInfo As Objects.Decisao, ByVal execParams As WFExec.ExecParametros) As WFExec.RetornoExecucao

        If execParams.ItemInfo.EtapaItem.UsuVinculado <> execParams.UserId Then
            execParams.ItemInfo.EtapaItem.UsuVinculado = execParams.UserId
            EtapaItem.Update(execParams.ItemInfo.EtapaItem)


            HistoricoUsuarioVinculado(execParams.ItemInfo.EtapaItem, execParams.ItemInfo.ItemProcesso)
        End If

        'alterando status do item devido a decisão
        If Not String.IsNullOrWhiteSpace(decisaoInfo.Status) Then
            execParams.ItemInfo.ItemProcesso.Item = ItemWorkflowAtivo.GetInfo(execParams.ItemInfo.ItemProcesso.Item.Id, Nothing)

            execParams.ItemInfo.ItemProcesso.Item.Status = decisaoInfo.Status
            ItemWorkflowAtivo.Update(execParams.ItemInfo.ItemProcesso.Item)
        End If

        Return (New WFExec.RetornoExecucao(WFExec.RetornoExecucao.TpRetorno.OK))
    End Function
    Private Function ExecutaAtividadeSaida(ByVal ExecParams As WFExec.ExecParametros) As WFExec.RetornoExecucao

        Dim Saida As Objects.AtividadeSaida

        ' An activity exit does no work of its own. History is written only when the history trace
        ' setting is on and an exit id is given, and routing then continues with the ordinary
        ' successor lookup.
        If ExecParams.OrigemId > 0 AndAlso Library.Settings.GetSetting(Of Boolean)("WFWorkflow.EnableHistoryTrace", False) Then
            Saida = AtividadeSaida.GetInfo(ExecParams.OrigemId)

            'gravando histórico
            HistoricoItem.Create(ExecParams.ItemInfo.EtapaItem, ExecParams.ItemInfo.ItemProcesso, _
                                 String.Format("{0} --> {1} [{2}]", Saida.Atividade.Nome, Saida.Titulo, Saida.Valor), _
                                 Constantes.HistoryLogLevel.Important, _
                                 ExecParams.Origem, ExecParams.OrigemId, ExecParams.EventoId, ExecParams.UserId)

        End If

        'se existe um trigger de execução, prepara para executar
        Return (New WFExec.RetornoExecucao(WFExec.RetornoExecucao.TpRetorno.OK))

    End Function

    Private Function ExecutaAtividade(ByVal execParams As WFExec.ExecParametros) As WFExec.RetornoExecucao
        Dim ModuloInfo As Objects.Modulo = Nothing
        Try

            ' Exits already present, whether chosen in the UI or restored by the duplicate check,
            ' mean the activity does not run again. OK lets TrataSaidas route those exits.
            If execParams.Saidas.Count > 0 Then Return (New WFExec.RetornoExecucao(WFExec.RetornoExecucao.TpRetorno.OK))

            Dim AtividadeInfo As Objects.Atividade = Atividade.GetInfo(execParams.OrigemId)

            HistoricoItem.Create(execParams.ItemInfo.EtapaItem, execParams.ItemInfo.ItemProcesso, _
                                    AtividadeInfo.Nome, _
                                    Constantes.HistoryLogLevel.Trace, _
                                    execParams.Origem, execParams.OrigemId, execParams.EventoId, _
                                    execParams.UserId)


            ' A missing module throws, and the local catch turns it into Erro with a monitoring
            ' event.
            ModuloInfo = Modulo.GetInfo(AtividadeInfo.ModuloId)
            If ModuloInfo Is Nothing OrElse ModuloInfo.Id = 0 Then
                Throw New Exception("The activity module was not found ! Id:" & AtividadeInfo.ModuloId)
            End If

            ' A module registered in LorvavexWorkflowModules runs directly. On success its exits
            ' replace Saidas; any other status throws.
            Dim currentModule = LorvavexWorkflowModules.GetWorkflowModule(ModuloInfo.Guid)

            ' Modules registered in the in-process registry run directly with a context built from
            ' the item, subprocess, step item, activity and user.
            If currentModule IsNot Nothing Then
                ' Nullable module called, executes directly
                Dim userInfo As DrataVia.Objects.User = AccessManagement.UserManager.GetUser(execParams.UserId.ToString(), False)

                Dim param As New ModuleExecutionContext(execParams.ItemInfo.ItemProcesso,
                                                        execParams.ItemInfo.SubProcessInfo,
                                                        execParams.ItemInfo.EtapaItem,
                                                        AtividadeInfo,
                                                        userInfo)

                ' A Completed result replaces Saidas with the module's exit ids. Any other status
                ' is read as an error result and thrown, so the catch below returns Erro.
                Dim results = currentModule.Execute(param)
                If results.Status = Abstractions.Enums.ModuleReturnStatus.Completed Then
                    Dim success = CType(results, Abstractions.IModuleExecutionCompleted)

                    execParams.Saidas = success.ExitIds.ToList()

                    Return (New WFExec.RetornoExecucao(WFExec.RetornoExecucao.TpRetorno.OK))

                Else
                    Dim errors = CType(results, Abstractions.IModuleExecutionError)
                    Throw New Exception(String.Format("Error on activity processing: Module={0} / Error:{1}",
                                                      ModuloInfo.Titulo,
                                                      errors.ExecException))
                End If
            End If

            ' Other modules go through the service interface found by module GUID. A null
            ' interface counts as not blind-executable.
            Dim AtividadeWF As Interfaces.IWFLBlindExec = ModuleManager.GetServiceInterface(ModuloInfo.Guid)


            ' Sets the information about the engine EngineInterface
            If Web.HttpContext.Current IsNot Nothing Then

                ' Items.Add fails on an existing key, so the previous interface value is removed
                ' first. The module can then read which device interface started the execution.
                If Web.HttpContext.Current.Items("ExecInterface") IsNot Nothing Then
                    Web.HttpContext.Current.Items.Remove("ExecInterface")
                End If
                Web.HttpContext.Current.Items.Add("ExecInterface", execParams.DeviceInterface)

            End If

            ' Modules that cannot run without a user get an interaction keyed by the activity id
            ' and the module GUID.
            If AtividadeWF Is Nothing OrElse Not AtividadeWF.BlindExecute(AtividadeInfo.Id) Then

                ' Sets UI interactions for the activity
                Dim InteractData As New WFExec.RetornoExecucao(WFExec.RetornoExecucao.TpRetorno.Interact)
                InteractData.AddUserInteraction(AtividadeInfo.Id, ModuloInfo.Guid)
                Return InteractData

            Else

                ' AtividadeId is set before ExecMethod, so the module sees which activity it is
                ' running.
                execParams.ItemInfo.AtividadeId = AtividadeInfo.Id

                ' Maps module results to engine results: Error and OK_NoAction become Ocupado,
                ' Chained needs Atividades, OK_WithReturn picks the single exit, OK_NoAutomation
                ' disables the step item and returns Retomar, and anything else throws.
                Select Case AtividadeWF.ExecMethod(execParams)

                    Case Constantes.RetornoAtividade.Error
                        Return (New WFExec.RetornoExecucao(WFExec.RetornoExecucao.TpRetorno.Ocupado))

                    Case Constantes.RetornoAtividade.Chained
                        'execução interna de todas as atividades encadeadas
                        Dim result = New WFExec.RetornoExecucao(WFExec.RetornoExecucao.TpRetorno.Chained)

                        If execParams.Atividades Is Nothing OrElse execParams.Atividades.Count = 0 Then
                            Throw New Exception("Activity id not defined for chained execution!")
                        End If

                        Return result

                    Case Constantes.RetornoAtividade.OK_NoAction
                        Return (New WFExec.RetornoExecucao(WFExec.RetornoExecucao.TpRetorno.Ocupado))

                    Case Constantes.RetornoAtividade.OK_WithReturn

                        'verificando saída somente caso este método não tenha sido chamado por uma execução de saída
                        If execParams.Saidas.Count = 0 Then

                            ' The activity must have exactly one exit. Zero or several throw,
                            ' because the engine cannot choose one.
                            Dim saidas As IEnumerable(Of Objects.AtividadeSaida) = AtividadeSaida.List(AtividadeInfo.Id)

                            If saidas.Count = 0 Then
                                Throw New Exception("No activity exit found for " & AtividadeInfo.Nome)

                            ElseIf saidas.Count > 1 Then
                                Throw New Exception("Multiple activity exits found for " & AtividadeInfo.Nome)

                            End If

                            If execParams.Saidas Is Nothing Then execParams.Saidas = New List(Of Integer)

                            execParams.Saidas.Add(saidas(0).Id)
                        End If

                        Return (New WFExec.RetornoExecucao(WFExec.RetornoExecucao.TpRetorno.OK))

                    Case Constantes.RetornoAtividade.OK_NoAutomation
                        Dim CurrentEtapaItem = execParams.ItemInfo.EtapaItem
                        ' CurrentEtapaItem refers to the same object as ItemInfo.EtapaItem, so the
                        ' Enabled change is what the update saves.
                        CurrentEtapaItem.Enabled = False
                        EtapaItem.Update(execParams.ItemInfo.EtapaItem)

                        Return (New WFExec.RetornoExecucao(WFExec.RetornoExecucao.TpRetorno.Retomar))

                    Case Else

                        Throw New Exception("Error on component processing : " & ModuloInfo.ASCXFile)

                End Select

            End If

        Catch ex As Exception

            ' When the module is known, its control file name goes into the event source, so
            ' failures can be grouped by module.
            If ModuloInfo IsNot Nothing Then
                Monitoring.Events.Raise(Monitoring.EventTypes.error, _
                                            "WFWorkflow.ActivityExec." & ModuloInfo.ASCXFile, _
                                            ex.ToString, _
                                            Monitoring.EventCodes.WFWorkflow, _
                                            Nothing)
            Else
                Monitoring.Events.Raise(Monitoring.EventTypes.error, _
                                            "WFWorkflow.ActivityExec", _
                                            ex.ToString, _
                                            Monitoring.EventCodes.WFWorkflow, _
                                            Nothing)
            End If

            Return (New WFExec.RetornoExecucao(WFExec.RetornoExecucao.TpRetorno.Erro))

        End Try

    End Function

    ''' <summary>
    ''' Cancels every active process of the workflow item. Each one is finalised, has its pending
    ''' events removed and its step items deleted, and gets history entries. The step item that
    ''' triggered the cancel is only marked, and Run deletes it at the end.
    ''' </summary>
    Private Function CancelaItem(ByVal execParams As WFExec.ExecParametros) As WFExec.RetornoExecucao

        'pegando processos ativos
        Dim Processos = ItemProcessoAtivo.List(execParams.ItemInfo.ItemProcesso.Item.Id, -1, -1, "")

        For i As Int32 = 0 To Processos.Count - 1

            'finalizando Processo
            Processos(i).Finalizado = True
            ' Finalising each process before its step items are deleted records the cancellation
            ' even if a later deletion fails.
            ItemProcessoAtivo.Update(Processos(i))

            'eliminando pendências
            EliminaPendencias(Processos(i).Id)

            Dim processoInfo As Objects.Processo = Processo.GetInfo(Processos(i).ProcessoId)
            Dim Etapas As IEnumerable(Of Objects.EtapaItem) = EtapaItem.List(Processos(i).Id, -1, False, 0, False)
            Dim Etapa As Objects.EtapaProcesso

            'historico de cancelamento
            HistoricoItem.Create(execParams.ItemInfo.EtapaItem, execParams.ItemInfo.ItemProcesso, _
                                 String.Format(MngGlossary.GetText("cancelprocess"), processoInfo.Nome), _
                                 Constantes.HistoryLogLevel.Essential, _
                                 execParams.Origem, execParams.OrigemId, execParams.EventoId, _
                                 execParams.UserId)

            For idxEtapa As Int32 = 0 To Etapas.Count - 1
                'eliminando as etapaItems (neste ambiente é preciso apagar a etapaItem em DB para não tentar executa-la, com mudança de state
                'pode se deixar no banco com state de cancelado para fins histórico)

                Etapa = EtapaProcesso.GetInfo(Etapas(idxEtapa).EtapaId, Nothing)

                ' The calling step item is still needed for the rest of this execution, so it is
                ' marked in DeleteEtapaItemId instead of being deleted now.
                If execParams.ItemInfo.EtapaItem.Id = Etapas(idxEtapa).Id Then
                    'para o item que chamou o cancelador isto deve ser feito ao final da execução
                    execParams.DeleteEtapaItemId = Etapas(idxEtapa).Id

                    Continue For
                End If

                EtapaItem.Delete(Etapas(idxEtapa).Id)

                'atualizando historico
                HistoricoItem.Create(execParams.ItemInfo.EtapaItem, execParams.ItemInfo.ItemProcesso, _
                                     String.Format(MngGlossary.GetText("cancelstep"), Etapa.Nome, Etapa.Id, processoInfo.Nome), _
                                     Constantes.HistoryLogLevel.Trace, _
                                     execParams.Origem, execParams.OrigemId, execParams.EventoId, _
                                     execParams.UserId)

            Next
        Next

        'prepara para não executar novos eventos
        execParams.ItemInfo.ItemProcesso.Finalizado = True

        ' Finalizado is set on the in-memory process, so ExecutaWF calls ControleItem.Finaliza
        ' after the OK result.
        Return (New WFExec.RetornoExecucao(WFExec.RetornoExecucao.TpRetorno.OK))
    End Function

    Private Function ExecutaPontoSemVolta(ByVal execParams As WFExec.ExecParametros) As WFExec.RetornoExecucao

        'entrou no ponto sem retorno: não retornamos ao status anterior nem temos como mudar esta execução
        execParams.ItemInfo.ItemProcesso.Item.ReadOnly = True
        ' The ReadOnly flag is saved at once, so it holds even if later steps of this request
        ' fail.
        ItemWorkflowAtivo.Update(execParams.ItemInfo.ItemProcesso.Item)

        'gravando histórico
        HistoricoItem.Create(execParams.ItemInfo.EtapaItem, execParams.ItemInfo.ItemProcesso, _
                             MngGlossary.GetText("reachedpnr"), _
                             Constantes.HistoryLogLevel.Normal, _
                             execParams.Origem, execParams.OrigemId, execParams.EventoId, _
                             execParams.UserId)

        Return (New WFExec.RetornoExecucao(WFExec.RetornoExecucao.TpRetorno.OK))

    End Function

    ''' <summary>
    ''' Ends the item process only when no pending events remain for the step item. Otherwise a
    ''' marker for this end component is queued so that it runs after all other pending work.
    ''' </summary>
    Private Function FinalizaItem(ByVal execParams As WFExec.ExecParametros) As WFExec.RetornoExecucao
        ' Workaround for wrongly executed activities skipping workflow exit.
        System.Threading.Thread.Sleep(1000)

        ' Pending events are read only after the one-second pause.
        Dim _eventos = EventoPendente.List(execParams.ItemInfo.ItemProcesso.Id, execParams.ItemInfo.EtapaItem.Id, "")

        If _eventos.Any Then

            ' If an end-of-process event is already queued, nothing more is added, so at most one
            ' marker waits.
            If _eventos.Where(Function(p) CType(p.OrigemTipo, Constantes.ComponenteProcesso) = Constantes.ComponenteProcesso.FimProcesso).Any Then
                Return (New WFExec.RetornoExecucao(WFExec.RetornoExecucao.TpRetorno.OK))
            End If

            'se tem pendencias, forçando uma execução para o fimprocesso   
            Dim PendenciaWF As New Objects.EventoPendente
            With PendenciaWF
                If execParams.ItemInfo.EtapaItem IsNot Nothing Then
                    .EtapaId = execParams.ItemInfo.EtapaItem.EtapaId
                    .EtapaItemId = execParams.ItemInfo.EtapaItem.Id
                End If
                .ItemProcessoId = execParams.ItemInfo.ItemProcesso.Id
                .OrigemId = execParams.OrigemId
                .OrigemTipo = CInt(execParams.Origem)
                ' LastEvent keeps this marker after every event renumbered by AjustaPendencias,
                ' which skips it.
                .ExecOrder = LastEvent

            End With

            EventoPendente.Create(PendenciaWF)

            Return (New WFExec.RetornoExecucao(WFExec.RetornoExecucao.TpRetorno.OK))

        End If

        ' Code to finish the item starts HERE
        Dim AllItens As IEnumerable(Of Objects.EtapaItem) = EtapaItem.List(execParams.ItemInfo.ItemProcesso.Id, -1, False, 0, False)
        Dim processoInfo As Objects.Processo
        ' A null list leaves the item open and returns OK.
        If AllItens Is Nothing Then
            Return New WFExec.RetornoExecucao(WFExec.RetornoExecucao.TpRetorno.OK)
        End If

        ' The item process is finished only when exactly one step item remains. With parallel
        ' branches still holding step items, this end only removes its own step item.
        If AllItens.Count = 1 Then
            execParams.ItemInfo.ItemProcesso.Finalizado = True
            ' DataFimExec exists only on the concrete ItemProcesso class, so the interface value
            ' is cast to set it.
            DirectCast(execParams.ItemInfo.ItemProcesso, ItemProcesso).DataFimExec = Now
            ItemProcessoAtivo.Update(execParams.ItemInfo.ItemProcesso)

            processoInfo = Processo.GetInfo(execParams.ItemInfo.ItemProcesso.ProcessoId)

            'item finalizado
            HistoricoItem.Create(execParams.ItemInfo.EtapaItem, execParams.ItemInfo.ItemProcesso, _
                                         String.Format(MngGlossary.GetText("itemended"), processoInfo.Nome), _
                                         Constantes.HistoryLogLevel.Essential, _
                                         execParams.Origem, execParams.OrigemId, execParams.EventoId, _
                                         execParams.UserId)

        End If

        ' A step id of 0 means no real step item backs this execution, so nothing is marked for
        ' deletion.
        If execParams.ItemInfo.EtapaItem.EtapaId > 0 Then
            RemoveEtapaItem(execParams)
        End If

        ' Removes executed events
        EliminaPendencias(execParams.ItemInfo.ItemProcesso.Id)

        ' Pending events for the whole item process are removed after finishing, whether or not it
        ' was the last step item.
        Return (New WFExec.RetornoExecucao(WFExec.RetornoExecucao.TpRetorno.OK))

    End Function

    ''' <summary>
    ''' Joins parallel branches. The flow continues only when no configured branch step still has an
    ''' active step item, or, without configuration, when every other incoming event has executed.
    ''' Otherwise the condenser's own step item is removed and Retomar waits for a pending event.
    ''' </summary>
    Private Function ExecutaCondensador(ByVal execParams As WFExec.ExecParametros) As WFExec.RetornoExecucao

        ' Fetch the Condensador item condition for the current executing workflow item
        ' Need to wait until all parallel steps are concluded to release the exec to a subsequent activity

        Dim CondensadorSteps As IEnumerable(Of Objects.EtapaCondensador) = EtapaCondensador.List(execParams.OrigemId)

        ' With configured condenser steps, the check uses active step items. Without them, it uses
        ' execution records of the incoming events.
        If CondensadorSteps IsNot Nothing AndAlso CondensadorSteps.Count > 0 Then

            'se tem sub células abertas e em execução, verifica e não prossegue o fluxo.
            Dim ListaEtapaItem As IEnumerable(Of Objects.EtapaItem) = EtapaItem.List(execParams.ItemInfo.ItemProcesso.Id, -1, False, 0, False)

            For Each Sub_Celula In CondensadorSteps 'temos ALL SUBCELL in there (left join)
                ' The step that reached the condenser does not block itself.
                If Sub_Celula.Etapa.Id = execParams.ItemInfo.Etapa.Id Then Continue For

                ' Another branch is still running when an active step item exists for that step in
                ' a compatible subprocess.
                If (From e In ListaEtapaItem Where e.EtapaId = Sub_Celula.Etapa.Id AndAlso
                         IsValidSPId(e.SubProcessId, execParams.ItemInfo.EtapaItem.SubProcessId)).Select(Function(e) e).Any Then
                    'está rodando alguém para este ponto de encontro, então não prosseguir e elimina a etapaItem
                    RemoveEtapaItem(execParams)
                    Return (New WFExec.RetornoExecucao(WFExec.RetornoExecucao.TpRetorno.Retomar))
                End If
            Next

        Else
            'esta parte serve para testar quando não interessa esperar TODOS os observadores (ou seja, continuar a execução)

            'pegando eventos para todos os observadores da etapa em execução
            'porém removendo os ATALHOS do select para processar posteriormente para poder prosseguir com a execução
            'caso encontre um fluxo que esteja executado ou em execução
            Dim Eventosx As IEnumerable(Of Objects.Evento) = Evento.List(execParams.ItemInfo.ItemProcesso.ProcessoId, _
                                                                0, Constantes.ComponenteProcesso.Nenhum, execParams.OrigemId, execParams.Origem)

            'processando eventos e removendo os ATALHOS e tentando segui-lo, caso não chegue a um entendimento, 
            'devolve-se os eventos que não são ATALHOS para que o fluxo não seja levado para execução
            'matendo assim a funcionalidade e tirando a regra de 50% para os fluxos
            Eventosx = TrataEventosAtalho(Eventosx, execParams.ItemInfo.ItemProcesso.ProcessoId)

            ' Every incoming event other than the one being executed must already be recorded as
            ' executed for this item process and subprocess.
            For i As Int32 = 0 To Eventosx.Count - 1
                If Eventosx(i).Id <> execParams.EventoId Then
                    'executar caso outro evento execute sem o id do EventoId do Condensador
                    If ItemExecucao.EventoExecutado(execParams.ItemInfo.ItemProcesso.Id, Eventosx(i).Id, execParams.ItemInfo.EtapaItem.SubProcessId) = False Then
                        'já foi executado ou está em execução, não deixando andar
                        RemoveEtapaItem(execParams)
                        Return (New WFExec.RetornoExecucao(WFExec.RetornoExecucao.TpRetorno.Retomar))
                    End If

                End If
            Next
        End If

        Return (New WFExec.RetornoExecucao(WFExec.RetornoExecucao.TpRetorno.OK))

    End Function

    ''' <summary>
    ''' A step item counts toward the current subprocess when the ids are equal, or, from the main
    ''' flow (0), when its subprocess is not a loop item. For example, current 0 and a step item in
    ''' non-loop subprocess 8 match, while current 3 and 8 do not.
    ''' </summary>
    Public Function IsValidSPId(stepItemSPId As Int32, currentSPId As Int32) As Boolean
        If stepItemSPId = currentSPId Then Return True


        If currentSPId = 0 Then
            Return ItemSubProcess.GetInfo(stepItemSPId).IsLoopItem = False
        End If

        Return False
    End Function

    ''' <summary>
    ''' Replaces events whose origin is a shortcut with the events leaving that shortcut's children,
    ''' and recurses until no shortcut-origin events remain. The condenser then checks the real
    ''' incoming events.
    ''' </summary>
    Private Function TrataEventosAtalho(ByVal eventosCondensador As IEnumerable(Of Objects.Evento), ByVal processoId As Int32) As IEnumerable(Of Objects.Evento)
        'verifica se tem atalho envolvido nos eventos de condensador e se sim, 
        'enfileira todos os atalhos de destino para retorno dos eventos sucessores esperados

        If (From e In eventosCondensador Where CType(e.OrigemTipo, Constantes.ComponenteProcesso) = Constantes.ComponenteProcesso.Atalho).Any = False Then Return eventosCondensador

        Dim retorno As New List(Of Objects.Evento)

        For i As Int32 = 0 To eventosCondensador.Count - 1

            If CType(eventosCondensador(i).OrigemTipo, Constantes.ComponenteProcesso) <> Constantes.ComponenteProcesso.Atalho Then
                retorno.Add(eventosCondensador(i))

            Else

                'buscando sucessores do sucessor de atalho
                Dim Atalhos = Atalho.ListChildren(eventosCondensador(i).OrigemId)

                For Each atalhoFilho As Objects.Atalho In Atalhos
                    'pegando evento filho do atalho de destino AtalhoDestId
                    Dim _eventosAtalho = Evento.List(processoId, 0, Constantes.ComponenteProcesso.Nenhum, atalhoFilho.Id, Constantes.ComponenteProcesso.Atalho)
                    retorno.AddRange(_eventosAtalho)

                Next

            End If

        Next

        ' The recursive call stops once a pass finds no shortcut origins. A list without shortcuts
        ' returns unchanged at the top of the method.
        Return TrataEventosAtalho(retorno, processoId)

    End Function
    ''' <summary>
    ''' A distributor only returns OK. Its fan-out comes from PegaProximaExecucao, which runs the
    ''' first successor and queues the others.
    ''' </summary>
    Private Function ExecutaDistribuidor(ByVal execParams As WFExec.ExecParametros) As WFExec.RetornoExecucao

        'não tem HistoricoItem nem nada!! vai verificar seus sucessores  

        Return (New WFExec.RetornoExecucao(WFExec.RetornoExecucao.TpRetorno.OK))

    End Function

    ''' <summary>
    ''' Shortcut behaviour is handled in routing by TrataAtalhos. Processing itself only returns OK.
    ''' </summary>
    Private Function ExecutaAtalho(ByVal execParams As WFExec.ExecParametros) As WFExec.RetornoExecucao
        'o atalho funciona para que mais de um evento possa apontar para o mesmo destino, 
        'e ao chegar no destino, se a sua saída não for ligada a uma decisão, se comportando como um distribuidor
        ' apenas devolve OK para seguir executando seus sucessores com a influencia dele.

        Return (New WFExec.RetornoExecucao(WFExec.RetornoExecucao.TpRetorno.OK))

    End Function
    ''' <summary>
    ''' A stop point records history and marks its step item for deletion. With no successors,
    ''' routing then defers and the step item is deleted.
    ''' </summary>
    Private Function ExecutaParada(ByVal execParams As WFExec.ExecParametros) As WFExec.RetornoExecucao

        HistoricoItem.Create(execParams.ItemInfo.EtapaItem, execParams.ItemInfo.ItemProcesso, _
                             MngGlossary.GetText("reachedstop"), _
                             Constantes.HistoryLogLevel.Essential, _
                             execParams.Origem, execParams.OrigemId, execParams.EventoId, _
                             execParams.UserId)

        If execParams.ItemInfo.EtapaItem.EtapaId > 0 Then
            RemoveEtapaItem(execParams)
        End If

        Return (New WFExec.RetornoExecucao(WFExec.RetornoExecucao.TpRetorno.OK))

    End Function

    ''' <summary>
    ''' Grants read access for an observer. Explicit "u" user restrictions take priority and become
    ''' the item's access list. Otherwise the observer's configured access list, with dynamic fields
    ''' resolved, is expanded and filtered by numeric role restrictions.
    ''' </summary>
    Private Function ExecutaObservador(ByVal execParams As WFExec.ExecParametros) As WFExec.RetornoExecucao

        'obtem lista de usuários observadores
        Dim restrLista As New List(Of Objects.ItemRestricao)

        Dim Datafields As New List(Of String)
        Datafields.Add("Restricoes(0).AcaoId")

        Dim itemProc As ItemProcesso = ItemProcessoAtivo.GetInfo(execParams.ItemInfo.ItemProcesso.Id, Datafields)

        ' Only restrictions on the observer type for this observer id are used.
        For i As Integer = 0 To itemProc.Restricoes.Count - 1
            If itemProc.Restricoes(i).AcaoTipo = Constantes.ComponenteProcesso.Observador And
               itemProc.Restricoes(i).AcaoId = execParams.OrigemId Then
                'captura somente a restrição relacionada a execução do observador atual
                restrLista.Add(itemProc.Restricoes(i))
            End If
        Next

        Dim usuarios As New List(Of Integer)
        Dim RestrStr As String()
        If restrLista.Count > 0 Then
            For Each restricao As Objects.ItemRestricao In restrLista

                RestrStr = restricao.Restricao.Split(";"c)

                For idx As Integer = 0 To UBound(RestrStr)
                    ' Only "u" tokens count here. Numeric role tokens are used by the fallback
                    ' branch below.
                    If RestrStr(idx).StartsWith("u") Then
                        Dim idUser As Int32 = CInt(RestrStr(idx).Replace("u", ""))
                        If usuarios.Contains(idUser) = False Then
                            usuarios.Add(idUser)
                        End If
                    End If
                Next
            Next
        End If

        If (usuarios.Count > 0) Then
            'restrição de usuário tem prioridade sobre a lista de acesso
            ItemReadersAtivo.AddReaders(execParams.ItemInfo.ItemProcesso.Id, usuarios)

            'armazenando usuarios no item
            Dim StrBuilId As New System.Text.StringBuilder

            For i As Integer = 0 To usuarios.Count - 1
                ' The access list is rebuilt in "u" form, for example users 12 and 7 give
                ' "u12;u7;", and it replaces the item's previous list.
                StrBuilId.AppendFormat("u{0};", usuarios(i))
            Next

            If String.IsNullOrWhiteSpace(StrBuilId.ToString()) = False Then
                execParams.ItemInfo.ItemProcesso.ListaAcesso = StrBuilId.ToString()
                ItemProcessoAtivo.Update(execParams.ItemInfo.ItemProcesso)
            End If

            Return (New WFExec.RetornoExecucao(WFExec.RetornoExecucao.TpRetorno.OK))

        Else
            'se não tiver usuário selecionado, verificar no cadastro dos observadores a configuração do observador ao processo pai

            Dim observadorInfo As Objects.Observador = Observador.GetInfo(execParams.OrigemId)
            ' Dynamic fields in the observer's access list are resolved against the current item
            ' before it is saved and expanded.
            observadorInfo.ListaAcesso = Tools.Dados.TrataCamposDinamicos(observadorInfo.ListaAcesso, execParams.ItemInfo)

            'atualiza dados com os de observador
            execParams.ItemInfo.ItemProcesso.ListaAcesso = observadorInfo.ListaAcesso
            ItemProcessoAtivo.Update(execParams.ItemInfo.ItemProcesso)

            usuarios = GetAllUsers(observadorInfo.ListaAcesso)

            If restrLista.Count > 0 Then
                'Caso exista restrição, a mesma como dito deve ser prioridade,
                'otimizando e descartando todos os usuarios existe apenas o necessário, 
                'validando para este observador em diante e parando nele como validação 
                'e analisando acesso já foi concedido para este item "álèm".
                Dim _restrTemp As New List(Of Integer)
                ' Numeric restriction tokens from all entries are joined with trailing semicolons.
                ' For example, entries "10;u3" and "11" give "10;11;".
                Dim _restrString As String = String.Empty
                For Each restricao As Objects.ItemRestricao In restrLista
                    RestrStr = restricao.Restricao.Split(";"c)

                    For idx As Integer = 0 To UBound(RestrStr)
                        If RestrStr(idx) <> "" And IsNumeric(RestrStr(idx)) Then
                            _restrString &= RestrStr(idx) & ";"
                        End If
                    Next
                Next

                ' With an empty access list, candidates come from the first restriction id alone.
                If usuarios.Count = 0 Then
                    usuarios = GetAllUsers((CInt(_restrString.Split(";"c)(0))) & ";")
                End If

                For idu As Integer = 0 To usuarios.Count - 1
                    ' Only users in every restriction role are kept as readers.
                    If AccessManagement.Security.IsUserInAllRoles(usuarios(idu), _restrString) Then
                        _restrTemp.Add(usuarios(idu))
                    End If
                Next

                usuarios = _restrTemp

            End If


            ' Readers are added even when the filter leaves none, and history is written either
            ' way.
            ItemReadersAtivo.AddReaders(execParams.ItemInfo.ItemProcesso.Id, usuarios)

            HistoricoItem.Create(execParams.ItemInfo.EtapaItem, execParams.ItemInfo.ItemProcesso, _
                                             observadorInfo.Nome, _
                                             Constantes.HistoryLogLevel.Trace, _
                                             execParams.Origem, execParams.OrigemId, execParams.EventoId, _
                                             execParams.UserId)


            Return (New WFExec.RetornoExecucao(WFExec.RetornoExecucao.TpRetorno.OK))

        End If

    End Function

    ''' <summary>
    ''' Writes an execution trace row for the current step item. conditionalWrite rows appear only
    ''' when the history trace setting is on. Optional step and step item ids of 0 fall back to the
    ''' current step item.
    ''' </summary>
    Public Sub SaveExecData(ByVal execParams As WFExec.ExecParametros, ByVal execMessage As String, _
                                 ByVal actionType As Constantes.ComponenteProcesso, _
                                 ByVal actionId As Int32, _
                                 ByVal conditionalWrite As Boolean, _
                                 Optional ByVal stepItemId As Int32 = 0, _
                                 Optional ByVal stepId As Int32 = 0)

        ' Unconditional writes (EXECCOMPLETE, return lists) are always stored, because the
        ' duplicate and condenser checks depend on them.
        If conditionalWrite Then

            ' Conditional write from here, depends if the WorkflowTrace code is enabled.
            If Library.Settings.GetSetting(Of Boolean)("WFWorkflow.EnableHistoryTrace", False) = False Then Return
        End If


        ' compose Exec Info for Save
        Dim execInfo As New Objects.ItemExecucao()

        With execInfo
            .TipoAcao = actionType
            .AcaoId = actionId
            .DataExecucao = Now()
            .EventoId = execParams.EventoId

            .ItemProcessoId = execParams.ItemInfo.ItemProcesso.Id
            .ItemWorkflowId = execParams.ItemInfo.ItemProcesso.Item.Id

            .UserId = execParams.UserId

            .Retorno = execMessage

            ' The subprocess comes from the step item, so traces from parallel subprocess
            ' instances stay apart.
            .SubProcessId = execParams.ItemInfo.EtapaItem.SubProcessId


            If stepId = 0 Then
                .EtapaId = execParams.ItemInfo.EtapaItem.EtapaId
            Else
                .EtapaId = stepId
            End If

            If stepItemId = 0 Then
                .EtapaItemId = execParams.ItemInfo.EtapaItem.Id
            Else
                .EtapaItemId = stepItemId
            End If

        End With

        ' HERE we do not continuously store the same exec as activities will be started before being executed.
        Dim Exec = From e In ItemExecucao.AcoesExecutadas(execInfo.EtapaItemId, execInfo.TipoAcao,
                                                            execInfo.AcaoId, execInfo.SubProcessId,
                                                            execInfo.Retorno)

        ' A row with the same step item, type, id, subprocess and message is never written twice,
        ' so repeated START or EXECCOMPLETE traces do not pile up.
        If Exec.Any Then Return

        ItemExecucao.Create(execInfo, execParams.ItemInfo.ItemProcesso.Item.Id)

    End Sub


#End Region


#Region "Funções Gerais"

    ''' <summary>
    ''' Retorna o usuário que executou uma determinada etapa
    ''' </summary>
    ''' <param name="itemId">Item workflow ID</param>
    ''' <param name="etapaId">Step ID</param>
    ''' <returns>The user ID of the last executor, or zero</returns>
    ''' <remarks>Caso exista histórico para o item para a etapa solicitada (único), 
    ''' será retornado o valor localizado, caso nao exista -> zero (aguardando atribuição)</remarks>
    Private Function GetExecutor(ByVal itemId As Int32, ByVal etapaId As Int32) As Int32


        ' Entries without an executor are ignored, and the executor of the latest remaining entry
        ' by Gravacao is returned. No history, or none with an executor, gives 0.
        Dim histList = HistoricoItem.List(itemId, etapaId, -1, -1, -1, False, Constantes.HistoryLogLevel.Important)

        ' Each history entry is filtered by step and Important level. An empty or null list gives
        ' 0, which makes TestaVinculoUsuario try the next rule.
        If histList IsNot Nothing AndAlso histList.Any Then
            ' Clears invalid histories cases.
            Dim _filteredList = From x In histList
                                Where x.UsrExecutor > 0

            ' For example, entries by user 5 at 09:00, user 0 at 10:00 and user 8 at 11:00 give 8.
            ' If every entry has executor 0, the null-conditional falls back to 0.
            Return If((From x In _filteredList Select x Order By x.Gravacao).LastOrDefault()?.UsrExecutor, 0)

        Else
            Return 0
        End If


    End Function

    ''' <summary>
    ''' This list is module-level, so it is shared by every execution in the application domain and
    ''' outlives single requests. Entries older than one hour are pruned on lookup.
    ''' </summary>
    Private Property ContextItems As List(Of KeyValuePair(Of Date, String))

    ''' <summary>
    ''' Old entries are pruned first, then a linear search for the exact value follows. A value set
    ''' more than an hour ago no longer counts.
    ''' </summary>
    Private Function HasContextItem(ByVal valor As String) As Boolean

        If ContextItems Is Nothing Then ContextItems = New List(Of KeyValuePair(Of Date, String))

        ' Delete invalid N-1 hour legacy values
        DeleteOldContextItems()

        For i = 0 To ContextItems.Count - 1
            If ContextItems(i).Value.Equals(valor) Then Return True
        Next

        Return False

    End Function

    ''' <summary>
    ''' Entries are stamped with the current time, which is what DeleteOldContextItems compares
    ''' against.
    ''' </summary>
    Private Sub SetContextItem(ByVal valor As String)

        If ContextItems Is Nothing Then ContextItems = New List(Of KeyValuePair(Of Date, String))

        ContextItems.Add(New KeyValuePair(Of Date, String)(DateTime.Now, valor))


    End Sub

    ''' <summary>
    ''' The loop runs backwards so that RemoveAt does not skip entries. Anything older than one hour
    ''' is dropped.
    ''' </summary>
    Private Sub DeleteOldContextItems()
        For i As Int32 = ContextItems.Count - 1 To 0 Step -1
            If (ContextItems(i).Key < Date.Now.AddHours(-1)) Then ContextItems.RemoveAt(i)
        Next
    End Sub

    ''' <summary>
    ''' Writes the end-of-step history at most once per step name within a web request, or once per
    ''' step item and name per hour when no web context exists. This prevents duplicate end entries
    ''' when several paths end the same step.
    ''' </summary>
    Private Sub GravaHistoricoFinal(ByVal execParams As WFExec.ExecParametros, ByVal endedStepName As String)
        ' Special code to deal with the End Step and possible duplicities in the

        ' Executes only when received on context (provided by the ActivityList.Page_Load event)
        ' And if the Application has the EndStepHistory entry already processed by  a previous execution.
        ' In this case clears it and executes normally

        If Web.HttpContext.Current IsNot Nothing Then
            ' Situação do ContextoReal da Aplicação WEB, ou possível em caso de chamada da api padrão
            If Web.HttpContext.Current.Items("Lorvavex.EndStepHistory-" & endedStepName) IsNot Nothing Then

                ' The marker for this step name exists, so the end history was already written in
                ' this request.
                Return

            End If

        Else
            ' Situação do ContextoAplicativo sem uma APP WEB (ex: Api)
            If HasContextItem(String.Format("{0}-{1}", execParams.ItemInfo.EtapaItem.Id, endedStepName)) Then


                ' Without a web context, the key combines step item id and step name, for example
                ' "15-Review".
                Return
            End If
        End If


        ' The stored history uses the subprocess-qualified step name.
        endedStepName = ItemSubProcess.GetSubProcessStepName(execParams.ItemInfo.EtapaItem.SubProcessId, endedStepName)

        'gravando historico final para a etapa executada
        HistoricoItem.Create(execParams.ItemInfo.EtapaItem, execParams.ItemInfo.ItemProcesso, _
                         String.Format(MngGlossary.GetText("endedstep"), endedStepName), _
                         Constantes.HistoryLogLevel.Essential, _
                         Constantes.ComponenteProcesso.FimEtapa, execParams.ItemInfo.EtapaItem.EtapaId, execParams.EventoId, _
                         execParams.UserId)

        ' The marker is recorded after the history is written, so a failed write does not suppress
        ' a later attempt.
        If Web.HttpContext.Current IsNot Nothing Then
            ' "Stores the processed end step history in the Asp.Net Application Context
            If Web.HttpContext.Current.Items("Lorvavex.EndStepHistory-" & endedStepName) Is Nothing Then
                Web.HttpContext.Current.Items.Add("Lorvavex.EndStepHistory-" & endedStepName, True)
            Else
                Web.HttpContext.Current.Items("Lorvavex.EndStepHistory-" & endedStepName) = True
            End If
        Else
            SetContextItem(String.Format("{0}-{1}", execParams.ItemInfo.EtapaItem.Id, endedStepName))
        End If

    End Sub

    ''' <summary>
    ''' Deletes the step item marked in DeleteEtapaItemId, first writing its end history and closing
    ''' its statistics. Nothing is marked (below 1), a missing step item and a missing step each
    ''' return without action.
    ''' </summary>
    Private Sub DeleteEtapaItem(ByVal execParams As WFExec.ExecParametros)
        ' if the step item has active exec processes, the step will not be deleted yet

        If execParams.DeleteEtapaItemId < 1 Then Return

        ' Pending events still tied to the step item would be orphaned, so deletion throws. Inside
        ' Run this ends the request as Erro.
        If (From s In EventoPendente.List(execParams.ItemInfo.ItemProcesso.Id, execParams.DeleteEtapaItemId, "")).Any Then
            Throw New Exception("Tryed to end stepitem with pending executions!")
        End If

        Dim GonItem = EtapaItem.GetInfo(execParams.DeleteEtapaItemId, False)

        If GonItem Is Nothing OrElse GonItem.Id = 0 Then Return

        Dim GonEtapa = EtapaProcesso.GetInfo(GonItem.EtapaId, Nothing)

        If GonEtapa Is Nothing OrElse GonEtapa.Id = 0 Then Return

        GravaHistoricoFinal(execParams, GonEtapa.Nome)

        CalculaEstatistica(execParams)

        EtapaItem.Delete(execParams.DeleteEtapaItemId)
    End Sub

    ''' <summary>
    ''' Only sets the deletion mark. The actual delete happens in DeleteEtapaItem when Run reaches
    ''' ExecDiferida, Fim or Vinculado.
    ''' </summary>
    Private Sub RemoveEtapaItem(ByVal execParams As WFExec.ExecParametros)
        ' Instructs the workflow execution controller engine to erase the STEPITEM associated 
        ' with the execution after a given task is accomplished. 

        ' -- This assignment is implemented due to the fact that the STEPITEMs cannot be deleted on the
        ' middle of a workflow execution as there are several ASYNC workflow exections that may end
        ' corrupting other executions (Including the API ones).

        execParams.DeleteEtapaItemId = execParams.ItemInfo.EtapaItem.Id

    End Sub
    ''' <summary>
    ''' Deletes each pending event listed for the item process. The list call passes 0 for the step
    ''' item id.
    ''' </summary>
    Private Sub EliminaPendencias(ByVal itemProcessoId As Int32)

        'Retira as execuções pendentes e agrega à lista como execuções atuais
        Dim pendencias = EventoPendente.List(itemProcessoId, 0, "")

        If pendencias IsNot Nothing AndAlso pendencias.Count > 0 Then
            For i As Integer = 0 To pendencias.Count - 1
                EventoPendente.Delete(pendencias(i).Id)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Closes the statistics record of the step item being deleted. It sets the end time, the total
    ''' duration, the working-time duration for the process, step and location, the step item's SLA,
    ''' and the executor who finished it.
    ''' </summary>
    Private Sub CalculaEstatistica(ByVal execParams As WFExec.ExecParametros)
        'atualizando Estatística da Etapa

        Dim estatisticaInfo As New Objects.EstatisticaEtapa()
        estatisticaInfo = EstatisticaEtapa.GetItemEtapa(execParams.DeleteEtapaItemId)

        If estatisticaInfo IsNot Nothing Then
            estatisticaInfo.Fim = Date.Now
            ' Inicio and Fim are nullable, and .Value requires both to be set. Fim is set on the
            ' line above and Inicio when the record was created.
            estatisticaInfo.PrazoFull = Estatistica.CalculaPrazoTotal(estatisticaInfo.Inicio.Value, estatisticaInfo.Fim.Value)
            estatisticaInfo.PrazoReal = Estatistica.CalculaPrazoReal(estatisticaInfo.Processo.Id, _
                                                                 estatisticaInfo.Etapa.Id, _
                                                                 execParams.ItemInfo.ItemProcesso.Localidade, _
                                                                 estatisticaInfo.Inicio.Value, _
                                                                 estatisticaInfo.Fim.Value)
            estatisticaInfo.SLA = execParams.ItemInfo.EtapaItem.EtapaSla

            estatisticaInfo.Executor = execParams.UserId
            estatisticaInfo.NomeExecutor = Estatistica.GetUserName(execParams.UserId)

            EstatisticaEtapa.Update(estatisticaInfo)
        End If
    End Sub

#End Region

End Module
End Namespace
