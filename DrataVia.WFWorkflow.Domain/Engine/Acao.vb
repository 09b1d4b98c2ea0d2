' Evaluates the due-date actions (prazos) configured on a workflow step when an item enters it.
' Actions that are due run at once; the rest are stored as scheduled AcaoItem records, which
' background runners execute later. TrataAcoes calls GetAcoes, which classifies each prazo through
' GetDateTimeExec, and then hands the results to TrataPrazosImediatos or TrataPrazosFuturos.
' ExecutaAcoesAgendadas starts one ScheduledProcessActionsRunner per process with pending
' schedules, and each runner repeatedly picks the next record and passes it to ExecutaAcaoItem. A
' stored record carries a parameter string whose layout depends on the action type, and any color
' and status tags appended at scheduling time are applied and stripped by AtualizaItemInfo before
' the action runs. Email recipients are resolved from %%-delimited agent tokens by
' getDestinatarios, with a fallback to the process managers when nothing usable remains.
Imports System.IO
Imports System.Configuration
Imports System.Net.Mail
Imports System.Text
Imports DrataVia.DataAccess
Imports DrataVia.Globalization
Imports DrataVia.Library
Imports DrataVia.Monitoring
Imports DrataVia.Objects.Constants
Imports DrataVia.WFWorkflow.Objects.Constantes
Imports DrataVia.WFWorkflow.Objects.Execucao
Imports DrataVia.WFWorkflow.Objects.HttpApi
Imports DrataVia.WFWorkflow.Objects.Interfaces
Imports Objects=DrataVia.WFWorkflow.Objects
Imports Tools=DrataVia.WFWorkflow.Domain.Tools
Imports System.Threading
Imports DrataVia.DataMapper
Imports DrataVia.DataMapper.DMPAttributes
Imports Monitoring = DrataVia.Monitoring
Imports DrataVia.AccessManagement.AdvancedManagement

Namespace Engine

''' <summary>
''' All members are shared. The only state kept between calls is the runner dictionary and its lock
''' below; everything else is loaded from the Domain layer on each call.
''' </summary>
Public Module Acao

#Region "Execução das ações programadas"

    ''' <summary>
    ''' Guards every read and write of _ProcessActionRunners. Both GetProcessActionRunner and
    ''' InterrompeExecucaoAcoesAgendadas take it, so a runner cannot be added while the stop loop is
    ''' enumerating the values.
    ''' </summary>
    Private ReadOnly PROCESS_ACTION_RUNNERS_LOCK As New Object()
    ''' <summary>
    ''' Runners are keyed "P" plus the process id, with the reexecution runner under "P0", and
    ''' nothing removes them. The same instance, with its busy flags, is therefore reused by every
    ''' later ExecutaAcoesAgendadas call for that process.
    ''' </summary>
    Private _ProcessActionRunners As IDictionary(Of String, ScheduledProcessActionsRunner) = New Dictionary(Of String, ScheduledProcessActionsRunner)()

#End Region

#Region "Execução das ações"

    ''' <summary>
    ''' Runs when an item reaches a step. Immediate actions run synchronously on the caller's
    ''' thread, and future ones are stored as AcaoItem records for the runners. itemParams is passed
    ''' on ByRef, so the immediate handlers update the same ItemProcesso the caller holds.
    ''' </summary>
    Public Sub TrataAcoes(ByVal etapaItem As Objects.EtapaItem, ByRef itemParams As ItemParametro)

        Dim imediatas As New List(Of Objects.Prazo)
        Dim futuras As New List(Of AcaoPrazo)

        'Pega definição das ações programadas
        Dim definitionFields As New List(Of String)
        ' Asks for the step definition to be loaded with its Prazos collection, which is all that
        ' classifying the actions needs.
        definitionFields.Add("Prazos(0).Nome")
        Dim etapaDef As Objects.EtapaProcesso = Domain.EtapaProcesso.GetInfo(etapaItem.EtapaId, definitionFields)
        If (etapaDef IsNot Nothing) Then
            If (etapaDef.Prazos.Any) Then
                ' A fresh ItemParametro is built so that its Etapa is the definition just loaded
                ' with its prazos, not whatever step the caller's parameters carried.
                GetAcoes(New ItemParametro(itemParams.ItemProcesso, etapaItem, itemParams.Processo, etapaDef), imediatas, futuras)
            End If
        Else
            ' A missing step definition is a hard error, so the caller's execution fails instead
            ' of silently skipping the step's actions.
            Throw New Exception(String.Format("StepId: {0} did not return a valid process step", etapaItem.EtapaId))
        End If

        'Executa as ações imediatas
        If imediatas.Count > 0 Then
            TrataPrazosImediatos(etapaItem, imediatas, itemParams)
        End If

        'Programa as ações futuras
        If (futuras.Count() > 0) Then
            ' Immediate actions such as redirect or finish delete the step item. Checking for it
            ' again avoids scheduling future actions against a step item that no longer exists.
            If (Domain.EtapaItem.GetInfo(etapaItem.Id, False) IsNot Nothing) Then
                TrataPrazosFuturos(etapaItem, futuras, itemParams)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Splits the step's prazos into two output lists. Example with Now = 10:00: an execution date
    ''' of 09:57 is immediate; 09:50 falls outside the five-minute window and goes to the immediate
    ''' list unless the ignore-delayed setting is on; 10:30 becomes a future AcaoPrazo; a prazo with
    ''' no date is immediate.
    ''' </summary>
    Private Sub GetAcoes(ByVal itemParams As ItemParametro, ByRef imediatas As List(Of Objects.Prazo), ByRef futuras As List(Of AcaoPrazo))

        'Pega o Id do modulo interAction
        Dim moduleInteract = Domain.Modulo.GetInfobyGuid("B190949D-2519-4A59-BE72-3DD0F1033810")
        ' When the GUID lookup finds no module the id is 0, so only prazos whose ModuloId is 0
        ' take the one-minute postponement below.
        Dim interactId As Integer = If(moduleInteract IsNot Nothing, moduleInteract.Id, 0)

        Dim acaoInfo As AcaoPrazo

        ' Skips empty entries and prazos without a positive Id, which could not be referenced by a
        ' scheduled record.
        For Each prazo In From p In itemParams.Etapa.Prazos Where p IsNot Nothing AndAlso p.Id > 0 Select p

            ' A priority of 0 or less applies to every item. A positive priority applies only to
            ' items with the same Prioridade; for example, a prazo with priority 2 is ignored for
            ' an item with priority 1.
            If (prazo.PrioridadeId <= 0) OrElse (prazo.PrioridadeId = itemParams.ItemProcesso.Prioridade) Then

                'Processa Incluindo dataDeExecucao
                Trace.Write("PRAZO", $"Prazo {prazo.Nome} - {prazo.Valor}")
                acaoInfo = New AcaoPrazo
                acaoInfo.Prazo = prazo
                ' acaoInfo is passed because, in the form-submission case, GetDateTimeExec reads
                ' the prazo's threshold and interval from it.
                acaoInfo.DataExecucao = GetDateTimeExec(itemParams, prazo.Etapa.Id, prazo.Id, prazo.Valor, prazo.Tipo, "PRAZO", Nothing, acaoInfo)

                'executa item somente na data definida
                'se não tiver execução então programa para zero horas
                'não retorna uma mensagem de erro
                If (
                    (acaoInfo.Prazo.Tipo = TipoPrazo.Form_Submission) AndAlso
                    (Not acaoInfo.DataExecucao.HasValue)) Then
                    ' For form-submission prazos, a missing date means the threshold was not
                    ' reached or the throttle window is still open. The action is then dropped for
                    ' this pass instead of running immediately.
                    Continue For
                End If

                'Se for interact
                If (prazo.ModuloId = interactId) Then
                    ' Prazos of this module never run inline. A past or missing date is moved to
                    ' one minute from now, which puts the prazo in the future list below so the
                    ' scheduled runner executes it.
                    If (acaoInfo.DataExecucao.HasValue) AndAlso (acaoInfo.DataExecucao > Now) Then

                    Else
                        acaoInfo.DataExecucao = Now.AddMinutes(1)
                    End If
                End If
                ' A missing date is treated as run-now. The immediate window is (Now-5min, Now],
                ' and both the form-submission trigger and the zero-value case return Now-1min, so
                ' they land inside it.
                If (Not acaoInfo.DataExecucao.HasValue) OrElse
                    ((acaoInfo.DataExecucao.Value <= Now) AndAlso (acaoInfo.DataExecucao.Value > Now.AddMinutes(-5))) Then
                    imediatas.Add(prazo)
                ElseIf (acaoInfo.DataExecucao.Value <= Now.AddMinutes(-5)) Then
                    ' Dates at or before Now-5min are overdue. By default they still run
                    ' immediately; the setting drops them entirely rather than scheduling them.
                    If (Not Settings.GetSetting(Of Boolean)("WFWorkfow.IgnoreDelayedActions", False)) Then
                        imediatas.Add(prazo)
                    End If
                Else
                    futuras.Add(acaoInfo)
                End If

            End If
        Next
    End Sub

    ''' <summary>
    ''' Persists each future action as an AcaoItem whose Parametro is built now, at scheduling time.
    ''' Tokens that depend on the item's current state are resolved once, and the runner later needs
    ''' only the stored text.
    ''' </summary>
    Private Sub TrataPrazosFuturos(ByVal etapaItem As Objects.EtapaItem, ByVal acoes As List(Of AcaoPrazo),
                ByRef itemParams As ItemParametro)

        For Each actionInfo In acoes
            Trace.Write("PRAZO", $"Prazo : {actionInfo.Prazo.Nome}")
            Dim acaoInfo = New Objects.AcaoItem()
            With acaoInfo
                .EtapaId = etapaItem.EtapaId
                .EtapaItemId = etapaItem.Id
                .Execucao = actionInfo.DataExecucao
                .ItemProcessoId = itemParams.ItemProcesso.Id
                .Loop = actionInfo.Prazo.Loop
                .Nome = actionInfo.Prazo.Nome
                .PrazoId = actionInfo.Prazo.Id
                .Tipo = actionInfo.Prazo.Acao
                ' Default empty parameter. FinalizaItem and any type not listed in the Select keep
                ' it empty, apart from the color and status tags.
                .Parametro = ""
                .PrazoProcesso = False

                Select Case actionInfo.Prazo.Acao
                    Case TipoAcao.EmailNotificacao
                        'parâmetro já possui os destinatários. Se tiver tokens então será necessário atualizá-los
                        Dim lNotif As Objects.Email = Domain.Email.GetInfo(actionInfo.Prazo.Id)
                        Dim lEmail As New Objects.Email
                        With lEmail
                            ' Passing True resolves agent tokens now. ExecutaAcaoItem resolves
                            ' recipients again only if %% is still present in the stored message.
                            .Destinatarios = getDestinatarios(itemParams, lNotif.Destinatarios, True)
                            If (Not String.IsNullOrWhiteSpace(lNotif.DestinatariosCopia)) Then
                                .DestinatariosCopia = getDestinatarios(itemParams, lNotif.DestinatariosCopia, True)
                            End If
                            If (Not String.IsNullOrWhiteSpace(lNotif.DestinatariosCopiaOculta)) Then
                                .DestinatariosCopiaOculta = getDestinatarios(itemParams, lNotif.DestinatariosCopiaOculta, True)
                            End If
                            .PrazoId = 0
                            .Texto = Tools.TrataCamposDinamicos(lNotif.Texto, itemParams)
                            .Titulo = Tools.TrataCamposDinamicos(lNotif.Titulo, itemParams)
                        End With
                        ' The whole message is stored as XML, and ExecutaAcaoItem reads it back
                        ' with the same SettingsSerializeAs.Xml mode, so Objects.Email must stay
                        ' serializable in both directions.
                        .Parametro = Library.Objects.ConvertObjectToString(lEmail, SettingsSerializeAs.Xml)
                        Trace.Write("PRAZO", $"Email : {.Parametro}")
                    Case TipoAcao.EscalarItem, TipoAcao.DelegarItem, TipoAcao.AtribuirItem
                        'Valor já vem com os tokens resolvidos
                        .Parametro = Tools.GetItemValue(itemParams, actionInfo.Prazo.ParamAcao)
                    Case TipoAcao.DesviarItem
                        ' Redirect stores the target step id as configured; DesviaItem receives it
                        ' converted to the integer step id.
                        .Parametro = actionInfo.Prazo.ParamAcao
                    Case TipoAcao.ActivityExec
                        ' The ActivityExec parameter layout is "<activity id>þ<prepared config>",
                        ' for example "45þ<config text>". ExecutaAcaoItem splits on the first þ to
                        ' get both parts back.
                        Dim executeParams As New StringBuilder
                        executeParams.AppendFormat("{0}þ",
                            actionInfo.Prazo.ParamAcao)
                        executeParams.Append(GetActivityConfig(actionInfo.Prazo.ParamAcao, itemParams))
                        .Parametro = executeParams.ToString()
                End Select

                'Inclui cor/status, se tiver
                If (Not String.IsNullOrEmpty(actionInfo.Prazo.Cor)) Then
                    ' Color and status are appended as tagged suffixes, for example
                    ' "...<CHCOLOR>Red</CHCOLOR><CHSTATUS>Late</CHSTATUS>". AtualizaItemInfo
                    ' applies and removes them before the action handler sees the parameter.
                    .Parametro += $"<CHCOLOR>{actionInfo.Prazo.Cor}</CHCOLOR>"
                End If
                If (Not String.IsNullOrEmpty(actionInfo.Prazo.Status)) Then
                    .Parametro += $"<CHSTATUS>{actionInfo.Prazo.Status}</CHSTATUS>"
                End If
            End With

            ' Creates one record per future prazo. Nothing here checks for an existing record of
            ' the same prazo and step item.
            Domain.AcaoItem.Create(acaoInfo)
        Next
    End Sub

    ''' <summary>
    ''' Asks the activity's module to prepare the configuration string that is stored with a
    ''' scheduled activity or passed to an immediate run. A module without IWFLDueExec yields an
    ''' empty string, and ExecDueActivity then rejects that module anyway.
    ''' </summary>
    Private Function GetActivityConfig(atividadeId As Integer, itemParams As ItemParametro) As String
        Trace.Write("PRAZO", $"AtividadeId : {atividadeId}")
        Dim result As String
        Dim lActivity As Objects.Atividade = Domain.Atividade.GetInfo(atividadeId)
        If (Tools.HasModuleInterface(lActivity.ModuloId, "IWFLDueExec")) Then
            Dim lModule As Object = Tools.GetModuleInstance(lActivity.ModuloId)
            ' The copy carries AtividadeId, so PrepareExec knows which activity to prepare while
            ' the caller's parameters stay unchanged.
            Dim lParams As New ItemParametro(itemParams.ItemProcesso,
                        itemParams.EtapaItem,
                        itemParams.Processo, itemParams.Etapa) With {
                            .AtividadeId = atividadeId
                        }
            result = DirectCast(lModule, IWFLDueExec).PrepareExec(lParams)
        Else
            result = String.Empty
        End If
        Return result

    End Function

    ''' <summary>
    ''' Requests a cooperative stop. Each runner only sets its stopping flag, and a running loop
    ''' exits after finishing its current action, so this method returns before the runners have
    ''' actually stopped.
    ''' </summary>
    Friend Sub InterrompeExecucaoAcoesAgendadas()
        SyncLock PROCESS_ACTION_RUNNERS_LOCK
            For Each runner As ScheduledProcessActionsRunner In ProcessActionRunners.Values
                runner.Finish()
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Starts one task per runner and blocks until all have ended. A runner that is still busy from
    ''' an earlier call returns a task that ends at once, so the wait does not cover that earlier
    ''' run.
    ''' </summary>
    Public Sub ExecutaAcoesAgendadas(reexecute As Boolean)
        Dim runners = ListRunners(reexecute)
        If (runners IsNot Nothing AndAlso runners.Any()) Then
            ' ToArray starts every runner before the wait, so the processes run in parallel on
            ' their own tasks.
            Dim tasks = (From t In runners Select t.Start()).ToArray()
            If (tasks IsNot Nothing AndAlso tasks.Any()) Then
                ' WaitAll rethrows task failures wrapped in an AggregateException. ExecutaAcaoItem
                ' catches its own errors, so such failures would come from the runner loop or the
                ' record lookup.
                Task.WaitAll(tasks)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reexecution mode uses a single runner with process id 0, whose RunNext picks records through
    ''' GetNextReexecution. Otherwise there is one runner per process reported with pending
    ''' schedules, and the result is Nothing when there are none.
    ''' </summary>
    Private Function ListRunners(reexecute As Boolean) As IEnumerable(Of ScheduledProcessActionsRunner)
        Dim result As IEnumerable(Of ScheduledProcessActionsRunner)
        If (reexecute) Then
            result = {GetProcessActionRunner(0)}
        Else
            Dim processesWithActions = Domain.AcaoItem.ListProcessesWithPendingSchedules()
            If (processesWithActions IsNot Nothing AndAlso processesWithActions.Any()) Then
                ' ToArray creates or fetches every runner now, each under the lock, before any
                ' task is started.
                result = (From p In processesWithActions Select GetProcessActionRunner(p)).ToArray()
            Else
                result = Nothing
            End If
        End If
        Return result
    End Function

    ''' <summary>
    ''' Executes one stored action and then settles the record. A one-shot action is removed. A
    ''' looping action is rescheduled when its next date moves forward and removed when it does not.
    ''' Any exception marks the record as Erro. Exceptions are logged and not rethrown, so the
    ''' runner continues with the next record.
    ''' </summary>
    Private Sub ExecutaAcaoItem(actionInfo As Objects.AcaoItem)
        Try
            ' If the step item was deleted after scheduling, a placeholder with the stored step
            ' and item ids and no editors is built, so actions such as emails can still run.
            Dim lEtapaItem As Objects.EtapaItem = Domain.EtapaItem.GetInfo(actionInfo.EtapaItemId, True)
            If (lEtapaItem Is Nothing) OrElse (lEtapaItem.Id < 1) Then
                lEtapaItem = New Objects.EtapaItem() With {
                    .EtapaId = actionInfo.EtapaId,
                    .ItemProcessoId = actionInfo.ItemProcessoId,
                    .ListaEdicao = String.Empty,
                    .UserPriority = 0,
                    .Users = New List(Of Objects.EtapaItemEditors),
                    .UsuCriador = 0,
                    .UsuVinculado = 0
                    }
            End If

            ' A missing active item makes the next line throw, which ends in the catch block and
            ' marks the action as Erro.
            Dim lItemProcesso As Objects.ItemProcesso = Domain.ItemProcessoAtivo.GetInfo(actionInfo.ItemProcessoId, Nothing)
            Dim lProcesso As Objects.Processo = Domain.Processo.GetInfo(lItemProcesso.ProcessoId)
            Dim lEtapa As Objects.EtapaProcesso = Domain.EtapaProcesso.GetInfo(lEtapaItem.EtapaId, Nothing)
            Dim lParams As New ItemParametro(lItemProcesso, lEtapaItem, lProcesso, lEtapa)

            ' Applies any color or status tags to the item first, then continues with the
            ' parameter stripped of them, so the handlers below see only the action payload.
            actionInfo.Parametro = AtualizaItemInfo(lItemProcesso, actionInfo.Parametro)

            Select Case actionInfo.Tipo
                Case TipoAcao.AtribuirItem
                    AtribuiEtapaItem(lParams.EtapaItem, actionInfo.Parametro)
                Case TipoAcao.DelegarItem
                    DelegaEtapaItem(lParams.EtapaItem, actionInfo.Parametro)
                Case TipoAcao.DesviarItem
                    DesviaItem(lParams.EtapaItem, actionInfo.Parametro)
                Case TipoAcao.EscalarItem
                    EscalaEtapaItem(lParams.EtapaItem, actionInfo.Parametro)
                Case TipoAcao.EmailNotificacao
                    Dim lEnviar As New Objects.Email
                    lEnviar = DirectCast(Library.Objects.GetObjectFromString(lEnviar.GetType(), SettingsSerializeAs.Xml, actionInfo.Parametro), Objects.Email)
                    'verifica se há replacements de destinatários. Caso utilize o formato "Objects.Constantes.AgentesProcesso" então replace no momento da execução. Caso utilize "%%" então replace dos campos dinamicos.
                    If lEnviar.Destinatarios.IndexOf("%%") <> -1 OrElse lEnviar.DestinatariosCopia.IndexOf("%%") <> -1 OrElse lEnviar.DestinatariosCopiaOculta.IndexOf("%%") <> -1 Then
                        lEnviar.Destinatarios = getDestinatarios(lParams, lEnviar.Destinatarios, True)
                        If (Not String.IsNullOrWhiteSpace(lEnviar.DestinatariosCopia)) Then
                            lEnviar.DestinatariosCopia = getDestinatarios(lParams, lEnviar.DestinatariosCopia, True)
                        End If
                        If (Not String.IsNullOrWhiteSpace(lEnviar.DestinatariosCopiaOculta)) Then
                            lEnviar.DestinatariosCopiaOculta = getDestinatarios(lParams, lEnviar.DestinatariosCopiaOculta, True)
                        End If
                    End If
                    EnviaNotificacao(lParams.EtapaItem, lEnviar)
                Case TipoAcao.FinalizaItem
                    FinalizaItem(lParams.EtapaItem)
                Case TipoAcao.ActivityExec
                    ' The parameter is "<activity id>þ<config>". The id is the text before the
                    ' first þ, and Substring keeps everything after that first þ, so the config
                    ' may itself contain þ.
                    Dim params() As String = actionInfo.Parametro.Split("þ"c)
                    Dim lActivityId = params(0)
                    Dim lActivityParams As String = actionInfo.Parametro.Substring(actionInfo.Parametro.IndexOf("þ") + 1)
                    Dim lLorvavexUserId As Integer

                    ' Scheduled activity runs are attributed to the service user id from settings,
                    ' or 0 when it is unset. Immediate runs in TrataPrazosImediatos pass 0.
                    lLorvavexUserId = Library.Settings.GetSetting("Lorvavex.ServiceUserId", 0)

                    ExecDueActivity(lActivityId, actionInfo.EtapaItemId, actionInfo.ItemProcessoId, lLorvavexUserId, lActivityParams)
                Case TipoAcao.ProcessActionExec
                    SLAExec.ExecUpdateSLA(actionInfo, lParams)
            End Select

            ' when the action is not recurring, it is removed
            If (Not actionInfo.Loop) Then
                ' Reloads the record so that the delete is skipped when the record was already
                ' removed while the action ran.
                actionInfo = Domain.AcaoItem.GetInfo(actionInfo.Id)
                If (actionInfo IsNot Nothing) Then
                    Domain.AcaoItem.Delete(actionInfo.Id)
                End If

            Else

                ' try to get the7 due original definition. If it is not available
                ' the schedule is deleted
                Dim prazoInfo As Objects.Prazo = Domain.Prazo.GetInfo(actionInfo.PrazoId)
                ' Without the prazo definition there is nothing to compute the next date from, so
                ' a looping action is removed instead.
                If (prazoInfo Is Nothing) OrElse (prazoInfo.Id < 1) Then
                    actionInfo = Domain.AcaoItem.GetInfo(actionInfo.Id)
                    If (actionInfo IsNot Nothing) Then
                        Domain.AcaoItem.Delete(actionInfo.Id)
                    End If

                Else

                    ' check if the action item is still available
                    Dim acaoAtual As Objects.AcaoItem = Domain.AcaoItem.GetInfo(actionInfo.Id)
                    If (acaoAtual IsNot Nothing) Then

                        ' since it is available, then deal with it accordingly
                        acaoAtual.Parametro = actionInfo.Parametro
                        actionInfo = acaoAtual
                        ' No base date is passed, so relative types count from now rather than
                        ' from the previous execution. For example, an hourly prazo run at 10:07
                        ' is next scheduled for 11:07.
                        Dim nextExecution As Date? = GetDateTimeExec(lParams, prazoInfo.Etapa.Id, prazoInfo.Id, prazoInfo.Valor, prazoInfo.Tipo)

                        ' The following condition checks if the scheduled action
                        ' is configured to repeat but the recalculated execution
                        ' date for the next execution is not different than the
                        ' last executed. In this scenario, it can be due to a
                        ' configueration problem as the action could be executed
                        ' lot of times in a very short period. This check is
                        ' important as the Interact problem that allowed 
                        ' more than 2.000 submissions in less thhan one day
                        ' has been caused by an emailing action being scheduled
                        ' every 2 seconds (happened due a misconfiguration) an copied
                        ' too many times. 
                        If (Not nextExecution.HasValue) OrElse
                                (actionInfo.Execucao.HasValue AndAlso
                                nextExecution.Value <= actionInfo.Execucao.Value) Then
                            ' Example: a stored Execucao of 10:00 with a recomputed next date of
                            ' 10:00 or earlier removes the record, while a next date of 10:05
                            ' takes the Update branch with status Pendente.
                            Monitoring.Events.Raise(
                                Monitoring.EventTypes.Critical,
                                "ExecutaAcaoItem",
                                $"Due {prazoInfo.Etapa.Id}/{prazoInfo.Id} configured to repeat with a value that does not move forward. Action {actionInfo.Id} finished after a single execution.",
                                Monitoring.EventCodes.WorkflowExecution,
                                Nothing)
                            Domain.AcaoItem.Delete(actionInfo.Id)
                        Else
                            actionInfo.Execucao = nextExecution
                            ' Pendente returns the record to the pool the runners pick from, at
                            ' its new Execucao.
                            actionInfo.Status = StatusAcao.Pendente
                            ' AVISO: NÃO PODEMOS PERMITIR LOOPS INFINITOS, POIS O PROCESSO SERIA BLOQUEADO CASO CAIA EM UM.
                            Domain.AcaoItem.Update(actionInfo)
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ' Reloads the record to mark it as failed. If it was deleted meanwhile, nothing is
            ' updated and only the error event is raised.
            If (actionInfo IsNot Nothing) Then
                Dim acaoAtual As Objects.AcaoItem = Domain.AcaoItem.GetInfo(actionInfo.Id)
                If (acaoAtual IsNot Nothing) Then
                    ' Keeps the parameter as this run changed it, with the color and status tags
                    ' already stripped if AtualizaItemInfo got that far.
                    acaoAtual.Parametro = actionInfo.Parametro
                End If
                actionInfo = acaoAtual
            End If
            If (actionInfo IsNot Nothing) Then
                Domain.AcaoItem.GetInfo(actionInfo.Id)
                ' Erro keeps the failed record out of the Pendente state that the loop branch
                ' sets, and records the failure on the stored action.
                actionInfo.Status = StatusAcao.Erro
                Domain.AcaoItem.Update(actionInfo)
                Monitoring.Events.Raise(Monitoring.EventTypes.Critical, "Workflow Service Execution", $"[thread:{If(Thread.CurrentThread.Name, String.Empty)} ]Workflow error executing item {actionInfo.Id} : {ex.ToString()}", Monitoring.EventCodes.WorkflowExecution, Nothing)
            Else
                Monitoring.Events.Raise(Monitoring.EventTypes.Critical, "Workflow Service Execution", $"[thread:{If(Thread.CurrentThread.Name, String.Empty)} ]Workflow error executing item {ex.ToString()}", Monitoring.EventCodes.WorkflowExecution, Nothing)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Each tag is read as a segment that includes its delimiters. That segment is cut from the
    ''' parameter, and the tags are then removed from it to get the value. Example:
    ''' "45þcfg&lt;CHSTATUS&gt;Late&lt;/CHSTATUS&gt;" sets the workflow item Status to "Late" and
    ''' returns "45þcfg".
    ''' </summary>
    Private Function AtualizaItemInfo(ByVal itemProcesso As Objects.ItemProcesso, ByVal updateValue As String) As String

        Dim result = updateValue

        'Atualiza status/cor, se tiver
        If (result.Contains("<CHSTATUS>")) Then
            Dim newStatus As String = Library.Text.GetEnclosedContent(result, "<CHSTATUS>", "</CHSTATUS>", 0, True)
            result = result.Replace(newStatus, String.Empty)
            itemProcesso.Item.Status = newStatus.Replace("<CHSTATUS>", String.Empty).Replace("</CHSTATUS>", String.Empty)
            ' Status is stored on the workflow item and color on the process item, so each tag
            ' updates a different record.
            Domain.ItemWorkflowAtivo.Update(itemProcesso.Item)
        End If
        If (result.Contains("<CHCOLOR>")) Then
            Dim newCor As String = Library.Text.GetEnclosedContent(result, "<CHCOLOR>", "</CHCOLOR>", 0, True)
            result = result.Replace(newCor, String.Empty)
            itemProcesso.StatusColor = newCor.Replace("<CHCOLOR>", String.Empty).Replace("</CHCOLOR>", String.Empty)
            Domain.ItemProcessoAtivo.Update(itemProcesso)
        End If

        Return result

    End Function

    ''' <summary>
    ''' Runs an activity through its module's IWFLDueExec implementation. A module without that
    ''' interface raises an error naming the module title; on the scheduled path that error marks
    ''' the action as Erro.
    ''' </summary>
    Private Sub ExecDueActivity(atividadeId As Integer, etapaItemId As Integer, itemProcessoId As Integer, userId As Integer, executeParams As String)
        Dim lActivity As Objects.Atividade = Domain.Atividade.GetInfo(atividadeId)

        If (Not Tools.HasModuleInterface(lActivity.ModuloId, "IWFLDueExec")) Then
            With Domain.Modulo.GetInfo(lActivity.ModuloId)
                Throw New Exception($"Module [{ .Titulo }] does not implement IWFLDueExec.")
            End With
        End If

        DirectCast(Tools.GetModuleInstance(lActivity.ModuloId), IWFLDueExec).ExecMethod(atividadeId, etapaItemId, itemProcessoId, userId, executeParams)
    End Sub


    ''' <summary>
    ''' Runs immediate prazos in three passes. First come the activity prazos of the module looked
    ''' up by GUID, then every other prazo in list order with its color and status, and last the
    ''' emails. Notifications therefore go out after the item has been reassigned or redirected.
    ''' </summary>
    Private Sub TrataPrazosImediatos(ByVal etapaItem As Objects.EtapaItem,
                                         ByVal prazos As List(Of Objects.Prazo),
                                         ByRef itemParams As ItemParametro)

        Dim prazo As Objects.Prazo
        Dim processaEmails As New List(Of Objects.Prazo)
        ' When this lookup finds no module, the first query selects nothing and every ActivityExec
        ' prazo is handled as an ordinary action in the second pass.
        Dim interactModule = Domain.Modulo.GetInfobyGuid("ACFDE8CE-9386-4C0D-A6B5-E6E8FA7EC3C7")

        'Roda Atividades
        For Each prazo In (From p In prazos
                           Where p.AcaoInt = TipoAcao.ActivityExec AndAlso interactModule IsNot Nothing AndAlso p.ModuloId = interactModule.Id)
            ' Color and status for these prazos are not applied, because only the second loop
            ' applies them.
            ExecDueActivity(prazo.ParamAcao, etapaItem.Id, itemParams.ItemProcesso.Id, 0, GetActivityConfig(prazo.ParamAcao, itemParams))
        Next

        'Executa demais ações imediatas
        For Each prazo In (From p In prazos
                           Where Not (p.AcaoInt = TipoAcao.ActivityExec AndAlso interactModule IsNot Nothing AndAlso p.ModuloId = interactModule.Id))
            ' Emails are only collected here; sending waits for the last loop, after every other
            ' action.
            Select Case prazo.Acao
                Case TipoAcao.EmailNotificacao
                    processaEmails.Add(prazo)
                Case TipoAcao.AtribuirItem
                    AtribuiEtapaItem(etapaItem, Tools.GetItemValue(itemParams, prazo.ParamAcao))
                Case TipoAcao.DelegarItem
                    DelegaEtapaItem(etapaItem, Tools.GetItemValue(itemParams, prazo.ParamAcao))
                Case TipoAcao.DesviarItem
                    DesviaItem(etapaItem, prazo.ParamAcao)
                Case TipoAcao.EscalarItem
                    EscalaEtapaItem(etapaItem, Tools.GetItemValue(itemParams, prazo.ParamAcao))
                Case TipoAcao.FinalizaItem
                    FinalizaItem(etapaItem)
                Case TipoAcao.ActivityExec
                    ExecDueActivity(prazo.ParamAcao, etapaItem.Id, itemParams.ItemProcesso.Id, 0, GetActivityConfig(prazo.ParamAcao, itemParams))
            End Select
            ' Color and status are applied per prazo after its action. When several prazos set
            ' them, the last one in list order wins.
            If (Not String.IsNullOrEmpty(prazo.Cor)) Then
                itemParams.ItemProcesso.StatusColor = prazo.Cor
                Domain.ItemProcessoAtivo.Update(itemParams.ItemProcesso)
            End If
            If (Not String.IsNullOrEmpty(prazo.Status)) Then
                itemParams.ItemProcesso.Item.Status = prazo.Status
                Domain.ItemWorkflowAtivo.Update(itemParams.ItemProcesso.Item)
            End If
        Next
        'Trata notificações imediatas - em segundo plano, para deixar centralizada a execução das outras ações imediatas
        For i As Integer = 0 To processaEmails.Count - 1
            ' Each email is sent inside its own Try, so one failure does not stop the others.
            Try
                Notifica(etapaItem,
                     itemParams, processaEmails(i).Id)
            Catch ex As Exception
                ' A failed send is not lost. It becomes a one-shot scheduled email five minutes
                ' later, with recipients resolved now and the prazo's color and status tags
                ' appended.
                DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Critical, "Send Email", "Error sending email for step. Changed for scheduled item. " & vbCrLf & ex.ToString, DrataVia.Monitoring.EventCodes.WorkflowNotification, Nothing)

                Dim lFutureActionInfo = New Objects.AcaoItem
                With lFutureActionInfo
                    .EtapaId = etapaItem.EtapaId
                    .EtapaItemId = etapaItem.Id
                    ' Five minutes ahead places the retry past the current moment, so a later
                    ' runner pass picks it up rather than this call.
                    .Execucao = Now.AddMinutes(5)
                    .ItemProcessoId = itemParams.ItemProcesso.Id
                    .Loop = False
                    .Nome = processaEmails(i).Nome
                    .PrazoId = processaEmails(i).Id
                    .Tipo = processaEmails(i).Acao
                    .Parametro = ""
                    .PrazoProcesso = False
                    'parâmetro já possui os destinatários. Se tiver tokens então será necessário atualizá-los
                    Dim lNotif As Objects.Email = Domain.Email.GetInfo(processaEmails(i).Id)
                    Dim lEmail As New Objects.Email
                    With lEmail
                        .Destinatarios = getDestinatarios(itemParams, lNotif.Destinatarios, True)
                        If (Not String.IsNullOrWhiteSpace(lNotif.DestinatariosCopia)) Then
                            .DestinatariosCopia = getDestinatarios(itemParams, lNotif.DestinatariosCopia, True)
                        End If
                        If (Not String.IsNullOrWhiteSpace(lNotif.DestinatariosCopiaOculta)) Then
                            .DestinatariosCopiaOculta = getDestinatarios(itemParams, lNotif.DestinatariosCopiaOculta, True)
                        End If
                        .PrazoId = 0
                        .Texto = Tools.TrataCamposDinamicos(lNotif.Texto, itemParams)
                        .Titulo = Tools.TrataCamposDinamicos(lNotif.Titulo, itemParams)
                    End With
                    .Parametro = Library.Objects.ConvertObjectToString(lEmail, SettingsSerializeAs.Xml)
                    ' These tags make ExecutaAcaoItem apply the color and status again when the
                    ' retry runs, even though the second loop already applied them.
                    If (Not String.IsNullOrEmpty(processaEmails(i).Cor)) Then
                        .Parametro += $"<CHCOLOR>{processaEmails(i).Cor}</CHCOLOR>"
                    End If
                    If (Not String.IsNullOrEmpty(processaEmails(i).Status)) Then
                        .Parametro += $"<CHSTATUS>{processaEmails(i).Status}</CHSTATUS>"
                    End If
                End With

                Domain.AcaoItem.Create(lFutureActionInfo)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Computes when a prazo should run. It returns Nothing for "do not run" (form submission below
    ''' the threshold or throttled, or the %%EMPTY%% marker), Now-1min for zero values, one year
    ''' ahead for an empty resolved value, and five years ahead after any exception. A bad
    ''' configuration thus pushes the action far into the future instead of failing the caller.
    ''' </summary>
    Public Function GetDateTimeExec(
        ByVal itemParams As ItemParametro,
        ByVal etapaId As Integer,
        ByVal prazoId As Integer,
        ByVal valorPrazo As String,
        ByVal prazoTipo As TipoPrazo,
        Optional ByVal origem As String = "PRAZO",
        Optional baseDate As Date? = Nothing,
        Optional acaoInfo As AcaoPrazo = Nothing) As Date?
        Try
            ' Form-submission prazos trigger on the number of step items instead of a date.
            ' Example: Valor "10", Intervalo "01:30", 12 step items and a stored trigger at 09:00
            ' give Nothing before 10:30. At 10:30 or later, the trigger time is saved and Now-1min
            ' returned. This branch needs acaoInfo with its Prazo.
            If (prazoTipo = TipoPrazo.Form_Submission) Then

                ' allow schedulings only once a minute for each alert definition
                Dim count As Integer =
                    DBContext.CountItems(Of Objects.EtapaItem)(
                    Filter.CreateFilter(Expressions.CreateFilter("EtapaId", 0, etapaId)),
                    True, Library.CacheManagement.CacheType.None)

                ' Valor holds the threshold count. A non-numeric value throws, and the catch
                ' returns the five-year date.
                Dim priorCount As Integer = CType(acaoInfo.Prazo.Valor, Integer)

                If (count > priorCount) Then
                    Dim ultimoAgendamento As Date
                    Dim limiteBloqueio As Date

                    ' The last trigger time is kept in a config record keyed by alias "PRAZO" plus
                    ' the prazo id. The throttle is therefore shared by every step item of that
                    ' prazo and persists between runs.
                    Dim bloqueioInfo = Domain.LorvavexConfig.GetbyAlias("NOTIFICAR.ITENS.AREATRABALHO", $"PRAZO{ acaoInfo.Prazo.Id }")
                    If (bloqueioInfo IsNot Nothing) Then
                        ' A failed parse leaves ultimoAgendamento at Date.MinValue, so the limit
                        ' lies in the past and the trigger is allowed.
                        Date.TryParse(bloqueioInfo.ConfigData.ToString(), ultimoAgendamento)
                        ' Intervalo must be "hours:minutes". A value without a colon makes
                        ' parts(1) fail, and the catch returns the five-year date.
                        Dim parts = acaoInfo.Prazo.Intervalo.Split(":")
                        limiteBloqueio = ultimoAgendamento.AddHours(parts(0)).AddMinutes(parts(1))
                    Else
                        ultimoAgendamento = Now()
                        ' With no record yet, the limit equals now, so the first time the
                        ' threshold is exceeded it triggers immediately and the record is created
                        ' on save.
                        limiteBloqueio = Now()
                        bloqueioInfo = New Objects.LorvavexConfig() With {
                            .ConfigType = "NOTIFICAR.ITENS.AREATRABALHO",
                            .ConfigAlias = $"PRAZO{ acaoInfo.Prazo.Id }",
                            .ConfigId = acaoInfo.Prazo.Id
                            }
                    End If

                    ' if the current date/time is greater than the time alert limit
                    ' and the current schedule is avaliable
                    ' then allows a new schedule to be created
                    If (Now() >= limiteBloqueio) Then
                        ' Stored at minute precision in day/month/year order and read back at the
                        ' top with the thread's current culture.
                        bloqueioInfo.ConfigData = Now().ToString("dd/MM/yyyy HH:mm")
                        Domain.LorvavexConfig.SaveInfo(bloqueioInfo)
                        ' One minute in the past falls inside GetAcoes' five-minute immediate
                        ' window.
                        Return Now.AddMinutes(-1)
                    Else
                        Return Nothing
                    End If

                Else
                    Return Nothing
                End If
            End If

            Dim lValue As String


            ' The %%EMPTY%% marker means no date, which GetAcoes treats as run-now.
            If (valorPrazo = "%%EMPTY%%") Then Return Nothing

            Dim futureDateInfo As IEnumerable(Of Objects.AgendamentoItem)

            ' look for scheduled actions
            If (origem = "PRAZO") Then
                ' An explicit schedule stored for the item overrides the prazo's own value. The
                ' PRAZO origin looks schedules up by prazo id; other origins use the key "<step
                ' id>_<prazo id>", for example "7_31".
                futureDateInfo = Domain.AgendamentoItem.List(itemParams.ItemProcesso.Id, itemParams.SubProcessId, origem, prazoId)
            Else
                futureDateInfo = Domain.AgendamentoItem.List(itemParams.ItemProcesso.Id, itemParams.SubProcessId, origem, 0, $"{etapaId}_{prazoId}")
            End If

            Dim nextDateInfo = futureDateInfo.FirstOrDefault()

            If (nextDateInfo IsNot Nothing) Then
                ' A schedule without config gives its stored execution date directly. With config
                ' "type;value", for example "3;2", the number replaces prazoTipo and the value
                ' replaces the prazo value before the calculation below. A non-numeric type leaves
                ' both unchanged.
                If String.IsNullOrWhiteSpace(nextDateInfo.AgendamentoConfig) Then
                    Return futureDateInfo(0).Execucao
                Else
                    Dim configInfo As String = nextDateInfo.AgendamentoConfig.Split(";")(0)
                    If IsNumeric(configInfo) Then
                        prazoTipo = CType(configInfo, Short)
                        valorPrazo = nextDateInfo.AgendamentoConfig.Split(";")(1)
                    End If
                End If
            End If

            ' Dynamic fields are resolved first, so the value can come from item data such as a
            ' date field.
            lValue = Tools.TrataCamposDinamicos(valorPrazo, itemParams)

            ' Every zero form means "now" and returns a moment inside the immediate window.
            If (lValue = "0") OrElse
                (lValue = "00:00") OrElse
                (lValue = "00:00:00") Then
                Return Now().AddMinutes(-1)
            End If

            'Data Vazia é programada para 1 ano
            If (String.IsNullOrWhiteSpace(lValue)) Then
                ' An empty resolved value is logged and parked one year ahead instead of running
                ' at once.
                Monitoring.Events.Raise(Monitoring.EventTypes.Error, "GetDateTimeExec", $"Error on GetDateTimeExec for step {etapaId}/{prazoId}")
                Return Now.AddYears(1)
            End If

            Trace.Write("PRAZO", $"Prazo Futuro [{prazoTipo}] - {itemParams.EtapaItem.Id} - {lValue}")
            ' Malformed values throw here; the catch turns them into the five-year date.
            ValidaPrazo(lValue, prazoTipo)
            Select Case prazoTipo
                Case TipoPrazo.Data, TipoPrazo.DataHoraCorte
                    ' Data and DataHoraCorte values are parsed with CDate under the current thread
                    ' culture.
                    Return CDate(lValue)
                Case TipoPrazo.DiasUteis

                    ' CalcPrazo is built from the process, the step and the item's Localidade. A
                    ' value containing a colon goes to GetNextSpecificTime; anything else goes to
                    ' GetNextSpecificDay as a count.
                    Dim lCalcPrazo As New CalcPrazo(itemParams.ItemProcesso.ProcessoId, etapaId, itemParams.ItemProcesso.Localidade)

                    ' baseDate is given only by callers that want to count from another moment;
                    ' otherwise CalcPrazo keeps its own starting BaseDate.
                    If (baseDate.HasValue AndAlso baseDate.HasValue) Then
                        lCalcPrazo.BaseDate = baseDate.Value
                    End If

                    If lValue.Contains(":") Then
                        Return lCalcPrazo.GetNextSpecificTime(lValue)
                    Else
                        Return lCalcPrazo.GetNextSpecificDay(lValue)
                    End If
                Case TipoPrazo.DiasCorridos
                    Dim lCalcPrazo As New CalcPrazo(itemParams.ItemProcesso.ProcessoId, etapaId, itemParams.ItemProcesso.Localidade)
                    If (baseDate.HasValue AndAlso baseDate.HasValue) Then
                        lCalcPrazo.BaseDate = baseDate.Value
                    End If
                    ' Calendar days are added to the base, and the resulting BaseDate is returned.
                    lCalcPrazo.AddDays(lValue)
                    Return lCalcPrazo.BaseDate
                Case TipoPrazo.Horas
                    Dim lCalcPrazo As New CalcPrazo(itemParams.ItemProcesso.ProcessoId, etapaId, itemParams.ItemProcesso.Localidade)
                    If (baseDate.HasValue AndAlso baseDate.HasValue) Then
                        lCalcPrazo.BaseDate = baseDate.Value
                    End If
                    ' Hours accept "h", "h:m" or "h:m:s" through GetTimespan; for example, "1:30"
                    ' adds one and a half hours.
                    lCalcPrazo.AddTimespan(GetTimespan(lValue), CalcPrazo.SpanType.Hours)
                    Return lCalcPrazo.BaseDate
                Case TipoPrazo.Minutos
                    ' ValidaPrazo has already required a numeric value, so "15" gives the base (or
                    ' now) plus 15 minutes.
                    Return If(baseDate.HasValue AndAlso baseDate.HasValue, baseDate.Value, Now).AddMinutes(lValue)
                Case TipoPrazo.Segundos
                    Dim ts = GetTimespan(lValue)
                    Return If(baseDate.HasValue AndAlso baseDate.HasValue, baseDate.Value, Now).AddSeconds(ts.TotalSeconds)
            End Select

            ' Reached only for a type no case handles; the catch turns it into the five-year date.
            Throw New Exception($"Due date type not defined for {prazoId} [{prazoTipo}]!")
        Catch ex As Exception

            ' Logged as Error and not rethrown. Callers receive only the far-future date and no
            ' other signal.
            Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Error, "GetDateTimeExec", ex.ToString())
            Return Now.AddYears(5)

        End Try

    End Function

    ''' <summary>
    ''' Parses "h", "h:m" or "h:m:s" into a TimeSpan. Examples: "2" gives 2:00:00, "1:30" gives
    ''' 1:30:00 and "1:30:15" gives 1:30:15. Parts are converted implicitly to Integer, so
    ''' non-numeric text throws.
    ''' </summary>
    Private Function GetTimespan(timeValue As String) As TimeSpan
        Dim result As TimeSpan
        If (Not timeValue.Contains(":")) Then
            result = New TimeSpan(timeValue, 0, 0)
        Else
            Dim parts As String()
            parts = timeValue.Split(":"c)
            If (UBound(parts) > 1) Then
                result = New TimeSpan(parts(0), parts(1), parts(2))
            Else
                result = New TimeSpan(parts(0), parts(1), 0)
            End If
        End If
        Return result
    End Function

    ''' <summary>
    ''' Throws on values the calculation in GetDateTimeExec cannot use. Types not listed here, such
    ''' as DataHoraCorte, pass unchecked.
    ''' </summary>
    Friend Sub ValidaPrazo(valorExecucao As String, prazoTipo As TipoPrazo)
        'Valida o valor do prazo conforme o tipo
        Select Case prazoTipo
            Case TipoPrazo.Data 'Formato deve ser dd/mm/aaaa
                If Not IsDate(valorExecucao) Then
                    Throw New Exception($"The value {valorExecucao} is not well formed as a due date [{prazoTipo.ToString}]!")
                End If
            Case TipoPrazo.DiasUteis, TipoPrazo.DiasCorridos, TipoPrazo.Horas 'Deve ser numerico
                ' Colon forms may have at most three numeric parts. "1:30:15" passes, "1:30:15:5"
                ' fails on the fourth part, and "1:x" fails as non-numeric.
                If (valorExecucao.Contains(":")) Then
                    Dim lParts As String() = valorExecucao.Split(":")
                    For i = 0 To lParts.Count - 1
                        If (Not IsNumeric(lParts(i))) Then
                            Throw New Exception($"The value {valorExecucao} is not well formed as a due date [{prazoTipo.ToString}]!")
                        End If
                        If (i > 2) Then
                            Throw New Exception($"The value {valorExecucao} is not well formed as a due date [{prazoTipo.ToString}]!")
                        End If
                    Next
                Else
                    If Not IsNumeric(valorExecucao) Then
                        Throw New Exception($"The value {valorExecucao} is not well formed as a due date [{prazoTipo.ToString}]!")
                    End If
                End If
            Case TipoPrazo.Minutos, TipoPrazo.Segundos
                If Not IsNumeric(valorExecucao) Then
                    Throw New Exception($"The value {valorExecucao} is not well formed as a due date [{prazoTipo.ToString}]!")
                End If
        End Select

    End Sub

#Region "Ações"

    ''' <summary>
    ''' Reloads the step item so the comparison uses the stored bound user. When that user already
    ''' equals UserId, nothing is saved and no history is written.
    ''' </summary>
    Private Sub AtribuiEtapaItem(ByVal etapaItem As Objects.EtapaItem, ByVal UserId As Integer)
        Dim lEtapaItem As Objects.EtapaItem
        lEtapaItem = Domain.EtapaItem.GetInfo(etapaItem.Id, False)
        If (lEtapaItem.UsuVinculado <> UserId) Then
            lEtapaItem.UsuVinculado = UserId
            Domain.EtapaItem.Update(lEtapaItem)
            Execucao.HistoricoUsuarioVinculado(lEtapaItem, ItemProcess.GetInfo(etapaItem.ItemProcessoId))
            Domain.HistoricoItem.Create(etapaItem, Nothing, String.Format(MngGlossary.GetText("itemattached"), UserId), HistoryLogLevel.Info, ComponenteProcesso.Acao, etapaItem.EtapaId, 0, 0)
        End If

    End Sub

    ''' <summary>
    ''' Ends the whole item. It deletes the step items listed for it, marks the active item
    ''' finished, writes history and then runs the process finalization through
    ''' ControleItem.Finaliza. Because the step item is gone, TrataAcoes afterwards skips scheduling
    ''' future actions.
    ''' </summary>
    Private Sub FinalizaItem(ByVal etapaItem As Objects.EtapaItem)
        Dim lEtapasItem = Domain.EtapaItem.List(etapaItem.ItemProcessoId, -1, False, 0, False)
        For i = 0 To lEtapasItem.Count - 1
            Domain.EtapaItem.Delete(lEtapasItem(i).Id)
        Next
        Dim lItemProcesso As Objects.ItemProcesso = Domain.ItemProcessoAtivo.GetInfo(etapaItem.ItemProcessoId, Nothing)
        lItemProcesso.Finalizado = True
        Domain.ItemProcessoAtivo.Update(lItemProcesso)

        Domain.HistoricoItem.Create(etapaItem, Nothing, MngGlossary.GetText("actionended"), HistoryLogLevel.Info, ComponenteProcesso.Acao, etapaItem.EtapaId, 0, 0)

        'Finaliza o processo
        Dim lProcesso As Objects.Processo = Domain.Processo.GetInfo(lItemProcesso.ProcessoId)
        Dim lEtapa As Objects.EtapaProcesso = Domain.EtapaProcesso.GetInfo(etapaItem.EtapaId, Nothing)
        Dim lParams As New ExecParametros(New ItemParametro(lItemProcesso, etapaItem, lProcesso, lEtapa), ComponenteProcesso.Finalizacao, 0, False)
        ControleItem.Finaliza(lParams)
    End Sub

    ''' <summary>
    ''' Replaces the step's editors. Every current editor record is deleted, users resolved from the
    ''' access list are added, and the bound user is cleared, so the item opens to the new group.
    ''' </summary>
    Private Sub DelegaEtapaItem(ByVal etapaItem As Objects.EtapaItem, ByVal listaAcesso As String)

        For i As Integer = 0 To etapaItem.Users.Count - 1
            Domain.EtapaItemEditors.Delete(etapaItem.Users(i).Id)
        Next
        Dim lUsers As List(Of Integer)
        lUsers = Execucao.GetAllUsers(listaAcesso)
        Execucao.AddUsuarios(etapaItem, lUsers)

        etapaItem.ListaEdicao = listaAcesso
        etapaItem.UsuVinculado = 0

        Domain.EtapaItem.Update(etapaItem)
        Domain.HistoricoItem.Create(etapaItem, Nothing, String.Format(MngGlossary.GetText("itemdelegated"), listaAcesso), HistoryLogLevel.Info, ComponenteProcesso.Acao, etapaItem.EtapaId, 0, 0)
    End Sub

    ''' <summary>
    ''' Unlike delegation, escalation keeps the current editors. It adds only listed users who are
    ''' not editors yet, then clears the bound user and stores the new access list.
    ''' </summary>
    Private Sub EscalaEtapaItem(ByVal etapaItem As Objects.EtapaItem, ByVal listaAcesso As String)
        'Adiciona lista de usuários à tabela de items acessíveis
        Dim lUsers As List(Of Integer)
        lUsers = Execucao.GetAllUsers(listaAcesso)
        For i As Integer = 0 To etapaItem.Users.Count - 1
            If lUsers.Contains(etapaItem.Users(i).UserId) Then
                lUsers.Remove(etapaItem.Users(i).UserId)
            End If
        Next
        Execucao.AddUsuarios(etapaItem, lUsers)

        'Limpa usuario vinculado
        etapaItem.UsuVinculado = 0

        'Inclui todos os usuários do nó à lista de execução, caso já não esteja definido
        etapaItem.ListaEdicao = listaAcesso
        Domain.EtapaItem.Update(etapaItem)
        Domain.HistoricoItem.Create(etapaItem, Nothing, String.Format(MngGlossary.GetText("roleadded"), listaAcesso), HistoryLogLevel.Info, ComponenteProcesso.Acao, etapaItem.EtapaId, 0, 0)
    End Sub

    ''' <summary>
    ''' The current step item is deleted before the workflow runs toward the target step. If that
    ''' run reports NaoExecutado, the exception comes after the deletion, and history is written
    ''' only on success.
    ''' </summary>
    Private Sub DesviaItem(ByVal etapaItem As Objects.EtapaItem, ByVal etapaId As Integer)
        Domain.EtapaItem.Delete(etapaItem.Id)
        'Desvia item para outra etapa
        Dim lEtapaItem As Objects.EtapaProcesso = Domain.EtapaProcesso.GetInfo(etapaItem.EtapaId, Nothing)
        Dim lProcesso As Objects.Processo = Domain.Processo.GetInfo(lEtapaItem.ProcessoId)
        Dim lParams As New ItemParametro(Domain.ItemProcessoAtivo.GetInfo(etapaItem.ItemProcessoId, Nothing), etapaItem, lProcesso, lEtapaItem)
        Dim lExecParams As New ExecParametros(lParams, ComponenteProcesso.Acao, etapaId, False)
        If (Execucao.ExecutaWF(lExecParams).Retorno = RetornoExecucao.TpRetorno.NaoExecutado) Then
            Throw New Exception("Error on item redirection - exec workflow returned error")
        End If
        Domain.HistoricoItem.Create(etapaItem, Nothing, String.Format(MngGlossary.GetText("stepchanged"), etapaId), HistoryLogLevel.Info, ComponenteProcesso.Acao, etapaItem.EtapaId, 0, 0)
    End Sub

    ''' <summary>
    ''' Immediate send of one email definition: To recipients, title and body are resolved against
    ''' the item before sending.
    ''' </summary>
    Private Sub Notifica(ByVal etapaItem As Objects.EtapaItem, ByVal itemParams As ItemParametro, ByVal notificacaoId As Integer)
        Dim enviar As Objects.Email = Domain.Email.GetInfo(notificacaoId)
        Dim destinatariosFinal As New Objects.Email
        destinatariosFinal.Destinatarios = getDestinatarios(itemParams, enviar.Destinatarios, True)
        destinatariosFinal.PrazoId = 0
        destinatariosFinal.Texto = Tools.TrataCamposDinamicos(enviar.Texto, itemParams)
        destinatariosFinal.Titulo = Tools.TrataCamposDinamicos(enviar.Titulo, itemParams)
        EnviaNotificacao(etapaItem, destinatariosFinal)
    End Sub

    Private Sub EnviaNotificacao(ByVal etapaItem As Objects.EtapaItem, ByVal email As Objects.Email)
        Try
            Dim msg As New MailMessage()
            ' ----------------Declaração dos Destinatários
            Dim arrMail() As String = email.Destinatarios.Split(";"c)

            Dim Listx As New List(Of String)
            For substitution = 0 To UBound(arrMail)
                If (arrMail(substitution).Trim() <> "" And Not Listx.Contains(arrMail(substitution).Trim())) Then
                    Listx.Add(arrMail(substitution).Trim)
                End If
            Next
            For substitution = 0 To Listx.Count - 1
                msg.To.Add(Listx(substitution))
            Next

            ' ---------------- Declaração dos CC
            If Not String.IsNullOrWhiteSpace(email.DestinatariosCopia) Then
                Dim arrEMail() As String = email.DestinatariosCopia.Split(";"c)

                Dim ListCC As New List(Of String)
                For substitution = 0 To UBound(arrEMail)
                    If (arrEMail(substitution).Trim() <> "" And Not ListCC.Contains(arrEMail(substitution).Trim())) Then
                        ListCC.Add(arrEMail(substitution).Trim)
                    End If
                Next
                For substitution = 0 To ListCC.Count - 1
                    msg.CC.Add(ListCC(substitution))
                Next

            End If

            ' ---------------- Declaração dos BCC
            If Not String.IsNullOrWhiteSpace(email.DestinatariosCopiaOculta) Then
                Dim arrEMail() As String = email.DestinatariosCopiaOculta.Split(";"c)

                Dim ListBCC As New List(Of String)
                For substitution = 0 To UBound(arrEMail)
                    If (arrEMail(substitution).Trim() <> "" And Not ListBCC.Contains(arrEMail(substitution).Trim())) Then
                        ListBCC.Add(arrEMail(substitution).Trim)
                    End If
                Next
                For substitution = 0 To ListBCC.Count - 1
                    msg.Bcc.Add(ListBCC(substitution))
                Next

            End If

            msg.Subject = email.Titulo
            msg.IsBodyHtml = True
            msg.Body = email.Texto
            msg.Priority = MailPriority.High
            ' A false result from the sender becomes an exception. The immediate path then
            ' reschedules the email, and the scheduled path marks the action as Erro.
            If Not Library.Email.SendEmail(msg) Then
                Throw New Exception($"Email not sent. SMTP failure, check application logs.")
            End If
            ' The history entry shows To and CC only, with "-" when there is no CC.
            Domain.HistoricoItem.Create(etapaItem, Nothing, String.Format(MngGlossary.GetText("emailsent"), email.Titulo, $"[{ email.Destinatarios }] - CC: [{ IIf(String.IsNullOrWhiteSpace(email.DestinatariosCopia), "-", email.DestinatariosCopia) }]"), HistoryLogLevel.Info, ComponenteProcesso.Acao, etapaItem.EtapaId, 0, 0)
        Catch lEx As FormatException
            DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Error, "Email format error", lEx.ToString, DrataVia.Monitoring.EventCodes.WorkflowExecution, Nothing)
        Catch lEx As Exception
            Throw
        End Try
    End Sub

#End Region

#Region "Auxiliares Ações"

    ''' <summary>
    ''' Turns a ";"-separated list that may contain %% agent tokens into email addresses. A list
    ''' without %% only goes through ClearEmptyItems. Tokens whose users have no email become empty,
    ''' and when the whole result ends up empty, ClearEmptyItems falls back to the process managers
    ''' or throws.
    ''' </summary>
    Public Function getDestinatarios(ByVal itemParams As ItemParametro, ByVal listaDestinatarios As String, replaceExecUsers As Boolean) As String
        If listaDestinatarios.IndexOf("%%") = -1 Then
            Return ClearEmptyItems(listaDestinatarios, itemParams.ItemProcesso.ProcessoId)
        End If

        'Verifica se tem algum destino configurado
        Dim result = listaDestinatarios

        'Substitui Gestores. O campo gestores possui uma lista de nódulos, precisa separar um por um e pegar o valor do mesmo.
        Dim lUser As DrataVia.Objects.Interfaces.IUserInfo
        Dim lCtrlUserId As Integer
        Dim lUserEmail As String

        ' prepares the fields that might have a multiple set of endpoints to receive the email
        ' a separator character must be given to every field so it will not be processed later
        ' once it has been handled
        If (Not replaceExecUsers) Then
            result = SaveReplaceString(result, Objects.Constantes.AgentesProcesso.GeradorItem)
            result = SaveReplaceString(result, Objects.Constantes.AgentesProcesso.GestorProcesso)
            result = SaveReplaceString(result, Objects.Constantes.AgentesProcesso.ObservadoresdoItem)
            ' Step tokens carry a step id up to the closing %%. Each iteration protects one whole
            ' token, and the protected form no longer matches, so the loop ends.
            While (result.IndexOf(Objects.Constantes.AgentesProcesso.GestorEtapa) > -1)
                lUserEmail = Library.Text.GetEnclosedContent(result, Objects.Constantes.AgentesProcesso.GestorEtapa, "%%", 0, True)
                result = SaveReplaceString(result, lUserEmail)
            End While
            While (result.IndexOf(Objects.Constantes.AgentesProcesso.ExecutordaEtapa) > -1)
                lUserEmail = Library.Text.GetEnclosedContent(result, Objects.Constantes.AgentesProcesso.ExecutordaEtapa, "%%", 0, True)
                result = SaveReplaceString(result, lUserEmail)
            End While
            While (result.IndexOf(Objects.Constantes.AgentesProcesso.ResponsaveisEtapa) > -1)
                lUserEmail = Library.Text.GetEnclosedContent(result, Objects.Constantes.AgentesProcesso.ResponsaveisEtapa, "%%", 0, True)
                result = SaveReplaceString(result, lUserEmail)
            End While
        End If

        'Gerador item
        If result.Contains(Objects.Constantes.AgentesProcesso.GeradorItem) Then
            ' The item creator is the UsuOwner of the workflow item; without an email, the token
            ' is cleared and a warning raised.
            lUser = UserInfoManager.GetUser(itemParams.ItemProcesso.Item.UsuOwner)
            If (lUser IsNot Nothing) AndAlso (Not String.IsNullOrEmpty(lUser.Email)) Then
                result = result.Replace(Objects.Constantes.AgentesProcesso.GeradorItem, lUser.Email)
            Else
                Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Warning, "Workflow Email", $"Sender not found : {itemParams.ItemProcesso.Item.UsuOwner}", DrataVia.Monitoring.EventCodes.WorkflowNotification, Nothing)
                result = result.Replace(Objects.Constantes.AgentesProcesso.GeradorItem, "")
            End If
        End If

        'Gestor do workflow
        If result.IndexOf(Objects.Constantes.AgentesProcesso.GestorProcesso) > -1 Then
            ' Gestores is an access list that GetAllUsers expands into users. Only users with an
            ' email are kept, each followed by ";".
            Dim lProcesso As Objects.Processo = Domain.Processo.GetInfo(itemParams.ItemProcesso.ProcessoId)
            Dim newListaGestores As New System.Text.StringBuilder
            For Each userId As Integer In Execucao.GetAllUsers(lProcesso.Gestores)
                lUser = UserInfoManager.GetUser(userId)
                If (lUser IsNot Nothing) AndAlso (Not String.IsNullOrEmpty(lUser.Email)) Then
                    newListaGestores.AppendFormat("{0};", lUser.Email)
                End If
            Next
            If (Not String.IsNullOrWhiteSpace(newListaGestores.ToString())) Then
                result = result.Replace(Objects.Constantes.AgentesProcesso.GestorProcesso, newListaGestores.ToString())
            Else
                Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Warning, "Workflow Email", $"Sender not found : {lProcesso.Gestores}", DrataVia.Monitoring.EventCodes.WorkflowNotification, Nothing)
                result = result.Replace(Objects.Constantes.AgentesProcesso.GestorProcesso, "")
            End If
        End If

        'Observadores do item
        If (result.IndexOf(Objects.Constantes.AgentesProcesso.ObservadoresdoItem) > -1) Then
            ' inclui os usuários que podem ver o item

            Dim fields As New List(Of String)
            fields.Add("Readers(0).UserId")
            ' Loads the item with only its Readers collection to list who may see it. Unlike the
            ' other tokens, no warning is raised when none of them has an email.
            Dim itemProcessoInfo As Objects.ItemProcesso = Domain.ItemProcessoAtivo.GetInfo(itemParams.ItemProcesso.Id, fields)

            Dim newListaGestores As String = ""
            For Each acesso As Objects.ItemReaders In itemProcessoInfo.Readers
                lUser = UserInfoManager.GetUser(acesso.UserId)
                If (lUser IsNot Nothing) AndAlso (Not String.IsNullOrEmpty(lUser.Email)) Then
                    newListaGestores += lUser.Email & ";"
                End If
            Next

            result = result.Replace(Objects.Constantes.AgentesProcesso.ObservadoresdoItem, newListaGestores)
        End If

        Dim email As String
        'Gestor etapa
        While result.IndexOf(Objects.Constantes.AgentesProcesso.GestorEtapa) > -1
            Dim lUserStep As String = Library.Text.GetEnclosedContent(result, Objects.Constantes.AgentesProcesso.GestorEtapa, "%%", 0, True)
            Try
                ' The step id is the text between the token prefix and the closing %%. Non-numeric
                ' text throws, and the catch clears that token.
                Dim lStepId As Integer = CType(lUserStep.Replace(Objects.Constantes.AgentesProcesso.GestorEtapa, "").Replace("%%", ""), Integer)

                Dim stepUsers As New System.Text.StringBuilder
                Dim managers As String = String.Empty

                ' looks fo related users used by the step manager
                ' try as a member of MNG! group as clarified with customer

                Dim item = Domain.ItemProcessoAtivo.
                                    GetInfo(itemParams.ItemProcesso.Id, New List(Of String) _
                                        From {"Acessos(0).EtapaId"}).
                                    Acessos.
                                    Where(Function(p) p.Acesso.StartsWith("MNG!") AndAlso
                                                p.EtapaId = lStepId AndAlso
                                                (itemParams.SubProcessId = 0 OrElse
                                                p.SubProcessId = 0 OrElse
                                                p.SubProcessId = itemParams.SubProcessId)).
                                    Select(Function(p) p).
                                    OrderByDescending(Function(p) p.Id).
                                    FirstOrDefault()

                ' if the access rights were found, try to look for
                If (item IsNot Nothing) Then
                    ' The most recent access record (highest Id) starting with "MNG!" for the step
                    ' overrides the step's configured managers. Its subprocess must match, with 0
                    ' on either side accepted. Substring(4) removes the four-character prefix and
                    ' leaves the access list.
                    managers = item.Acesso.Substring(4)
                Else
                    ' With no such record, the managers configured on the step definition are
                    ' used.
                    managers = Domain.EtapaProcesso.GetInfo(lStepId, Nothing).Gestores
                End If
                ' combines all user matching with the access rights into a single users
                ' rights for the step instance
                For Each userId As Integer In Execucao.GetAllUsers(managers)
                    lUser = UserInfoManager.GetUser(userId)
                    If (lUser IsNot Nothing) AndAlso (Not String.IsNullOrEmpty(lUser.Email)) Then
                        stepUsers.AppendFormat("{0};", lUser.Email)
                    End If
                Next
                If (Not String.IsNullOrWhiteSpace(stepUsers.ToString())) Then
                    result = result.Replace(lUserStep, stepUsers.ToString)
                Else
                    Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Warning, "Workflow Email", $"Recipient not found : {managers}", DrataVia.Monitoring.EventCodes.WorkflowNotification, Nothing)
                    result = result.Replace(lUserStep, String.Empty)
                End If
            Catch ex As Exception
                Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Critical, "Workflow Email", ex.ToString, DrataVia.Monitoring.EventCodes.WorkflowNotification, Nothing)
                result = result.Replace(lUserStep, String.Empty)
            End Try
        End While

        'Executor  etapa
        While result.IndexOf(Objects.Constantes.AgentesProcesso.ExecutordaEtapa) > -1
            Dim lUserStep As String = Library.Text.GetEnclosedContent(result, Objects.Constantes.AgentesProcesso.ExecutordaEtapa, "%%", 0, True)
            Try
                Dim lStepId As String = lUserStep.Replace(Objects.Constantes.AgentesProcesso.ExecutordaEtapa, "").Replace("%%", "")
                ' The executor is looked up by item, step and subprocess. A result of 0 or less
                ' means no executor was found, and the token is cleared with a warning.
                Dim lUserId As Integer = ItemExecucao.GetExecutor(itemParams.ItemProcesso.Id, lStepId, itemParams.SubProcessId)
                If (lUserId > 0) Then

                    lUser = UserInfoManager.GetUser(lUserId)
                    If (lUser IsNot Nothing) AndAlso (Not String.IsNullOrEmpty(lUser.Email)) Then
                        result = result.Replace(lUserStep, lUser.Email)
                    Else
                        Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Warning, "Workflow Email", $"Recipient not found : {lUserId}", DrataVia.Monitoring.EventCodes.WorkflowNotification, Nothing)
                        result = result.Replace(lUserStep, String.Empty)
                    End If

                Else
                    Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Warning, "Workflow Email", $"Recipient not found for step : {lUserStep}", DrataVia.Monitoring.EventCodes.WorkflowNotification, Nothing)
                    result = result.Replace(lUserStep, String.Empty)
                End If
            Catch ex As Exception
                Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Critical, "Workflow Email", ex.ToString, DrataVia.Monitoring.EventCodes.WorkflowNotification, Nothing)
                result = result.Replace(lUserStep, String.Empty)
            End Try
        End While

        'Responsáveis pela etapa
        While result.IndexOf(Objects.Constantes.AgentesProcesso.ResponsaveisEtapa) > -1
            Dim lUserStep As String = Library.Text.GetEnclosedContent(result, Objects.Constantes.AgentesProcesso.ResponsaveisEtapa, "%%", 0, True)
            Try
                Dim lStepId As String = lUserStep.Replace(Objects.Constantes.AgentesProcesso.ResponsaveisEtapa, "").Replace("%%", "")
                ' An empty list, including one GetResponsaveis returns after an internal error,
                ' falls back to the step's managers.
                Dim lUsers As List(Of Integer) = GetResponsaveis(lStepId, itemParams.EtapaItem.ItemProcessoId, itemParams.ItemProcesso.Item.UsuOwner, itemParams.SubProcessId)
                If lUsers.Count = 0 Then
                    Dim lEtapa As Objects.EtapaProcesso = Domain.EtapaProcesso.GetInfo(lStepId, Nothing)
                    lUsers.AddRange(Execucao.GetAllUsers(lEtapa.Gestores))
                End If
                email = ""
                For i As Integer = 0 To lUsers.Count - 1
                    lUser = UserInfoManager.GetUser(lUsers(i))
                    If (lUser IsNot Nothing) AndAlso (Not String.IsNullOrEmpty(lUser.Email)) Then
                        email += lUser.Email & ";"
                    End If
                Next
                ' Unlike the other token kinds, an empty result is substituted here without a
                ' warning.
                result = result.Replace(lUserStep, email)
            Catch ex As Exception
                Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Critical, "Workflow Email", ex.ToString, DrataVia.Monitoring.EventCodes.WorkflowNotification, Nothing)
                result = result.Replace(lUserStep, "")
            End Try
        End While

        ' Remaining %% fields are resolved as ordinary dynamic fields, for example an item field
        ' holding an address.
        result = Tools.TrataCamposDinamicos(result, itemParams)
        If (Not replaceExecUsers) Then
            result = RecoverReplaceString(result)
        End If
        ' The final pass removes empty entries and ensures at least one recipient, or throws.
        Return ClearEmptyItems(result, itemParams.ItemProcesso.ProcessoId)
    End Function

    ''' <summary>
    ''' Swaps %% for µµ only inside the given token text; for example, "%%ABC%%" becomes "µµABCµµ"
    ''' wherever it occurs in the content.
    ''' </summary>
    Private Function SaveReplaceString(originalContent As String, replacement As String) As String
        Dim changeContent As String = replacement.Replace("%%", "µµ")
        Return originalContent.Replace(replacement, changeContent)
    End Function

    ''' <summary>
    ''' Reverses SaveReplaceString across the whole text, so any µµ already present in the original
    ''' list also becomes %%.
    ''' </summary>
    Private Function RecoverReplaceString(originalContent As String) As String
        Return originalContent.Replace("µµ", "%%")
    End Function

    ''' <summary>
    ''' Normalises "a@x;; ;b@y" to "a@x;b@y;", keeping the trailing separator and leaving entries
    ''' untrimmed. If nothing is left, the process managers with an email are used. If there are
    ''' none, an Error event is raised and an exception thrown to whoever asked for recipients.
    ''' </summary>
    Private Function ClearEmptyItems(mailBoxes As String, processoId As Integer) As String
        Dim items() As String = mailBoxes.Split(";"c)
        Dim processedList As New StringBuilder
        If (items IsNot Nothing) Then
            For i As Integer = 0 To UBound(items)
                If (Not String.IsNullOrWhiteSpace(items(i))) Then
                    processedList.AppendFormat("{0};", items(i))
                End If
            Next
        End If
        If (String.IsNullOrWhiteSpace(processedList.ToString())) Then
            ' in this scenario, where the workflow design did not produce
            ' any valid endpoint for the email (all were cleared, then
            ' emails are sent to process managers
            Dim lProcesso As Objects.Processo = Domain.Processo.GetInfo(processoId)
            Dim hasRecipient As Boolean = False
            Dim lUser As DrataVia.Objects.Interfaces.IUserInfo
            For Each userId As Integer In Execucao.GetAllUsers(lProcesso.Gestores)
                lUser = UserInfoManager.GetUser(userId)
                If (lUser IsNot Nothing) AndAlso (Not String.IsNullOrEmpty(lUser.Email)) Then
                    hasRecipient = True
                    processedList.AppendFormat("{0};", lUser.Email)
                End If
            Next
            If (Not hasRecipient) Then
                Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Error, "Workflow Email", $"Recipient not found : {mailBoxes}", DrataVia.Monitoring.EventCodes.WorkflowExecution, Nothing)
                Throw New Exception($"WFWorkflow Recipient not found : {mailBoxes}")
            End If
        End If
        Return processedList.ToString()
    End Function

    ''' <summary>
    ''' Returns the people responsible for a step of the item: the bound user when one is set,
    ''' otherwise every editor. When no step item exists yet, a provisional one is built from the
    ''' step definition and restrictions are applied using the first step manager. Errors are logged
    ''' and give an empty list.
    ''' </summary>
    Private Function GetResponsaveis(ByVal EtapaId As Integer, ByVal ItemProcessoId As Integer, ByVal ItemOwnerId As Integer, subProcessId As Integer) As List(Of Integer)
        Dim lEtapasItem As Objects.EtapaItem
        Dim lUsers As New List(Of Integer)
        Try
            lEtapasItem = GetStepItemInfo(ItemProcessoId, EtapaId, subProcessId)
            If ((lEtapasItem Is Nothing)) Then
                Dim lEtapaInfo As Objects.EtapaProcesso = Domain.EtapaProcesso.GetInfo(EtapaId, Nothing)
                lEtapasItem = New Objects.EtapaItem() With {
                .EtapaId = EtapaId,
                .ItemProcessoId = ItemProcessoId,
                .ListaEdicao = lEtapaInfo.Acesso,
                .UserPriority = 0,
                .Gestores = lEtapaInfo.Gestores,
                .UsuCriador = ItemOwnerId,
                .UsuVinculado = 0,
                .SubProcessId = subProcessId
            }
                Execucao.VerificaRestricoes(lEtapasItem, lEtapaInfo, Execucao.GetAllUsers(lEtapaInfo.Gestores)(0)) 'Aplica restrições
            End If
            If (lEtapasItem.UsuVinculado <> 0) Then
                lUsers.Add(lEtapasItem.UsuVinculado)
            Else
                For j = 0 To lEtapasItem.Users.Count - 1
                    lUsers.Add(lEtapasItem.Users(j).UserId)
                Next
            End If
            Return lUsers
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Critical, "Workflow Email", ex.ToString, DrataVia.Monitoring.EventCodes.WorkflowNotification, Nothing)
            Return New List(Of Integer)
        End Try
    End Function

    ''' <summary>
    ''' Prefers the step item of the same subprocess and otherwise takes the first one listed, which
    ''' may belong to another subprocess. Returns Nothing when the step has no step item.
    ''' </summary>
    Private Function GetStepItemInfo(itemProcessId As Integer, stepId As Integer, subProcessId As Integer) As Objects.EtapaItem

        Dim stepInfo As Objects.EtapaItem
        Dim allstepInfo As IEnumerable(Of Objects.EtapaItem) = Domain.EtapaItem.List(itemProcessId, stepId, False, 0, True)

        If (allstepInfo Is Nothing) OrElse (allstepInfo.Count = 0) Then
            Return Nothing
        End If

        stepInfo = (From i In allstepInfo
                   Where i.SubProcessId = subProcessId
                   Select i).FirstOrDefault()

        If (stepInfo IsNot Nothing) Then
            Return stepInfo
        Else
            Return allstepInfo(0)
        End If


    End Function

#End Region

#End Region

#Region "Inner definitions"
    ''' <summary>
    ''' Executes scheduled actions for one process, or reexecutions when the id is 0, on a
    ''' long-running task. Its three flags are read and written under a lock on the instance: Start
    ''' sets Starting when the runner is idle, TryBeginRun turns that into IsProcessing in one step,
    ''' and IsStopping asks the loop to end.
    ''' </summary>
    Friend Class ScheduledProcessActionsRunner
        Public Sub New(processid As Integer)
            _ProcessId = processid
        End Sub

        Private ReadOnly Property ProcessId As Integer
            Get
                Return _ProcessId
            End Get
        End Property
        Private _ProcessId As Integer

        ''' <summary>
        ''' Shared by every runner; CurrentCulture computes it on first use and reuses it
        ''' afterwards.
        ''' </summary>
        Private Shared _CurrentCulture As System.Globalization.CultureInfo

        Private Property IsProcessing As Boolean
            Get
                SyncLock Me
                    Return _isProcessing
                End SyncLock
            End Get
            Set(value As Boolean)
                SyncLock Me
                    _isProcessing = value
                End SyncLock
            End Set
        End Property
        Private _isProcessing As Boolean
        Private Property IsStopping As Boolean
            Get
                SyncLock Me
                    Return _isStopping
                End SyncLock
            End Get
            Set(value As Boolean)
                SyncLock Me
                    _isStopping = value
                End SyncLock
            End Set
        End Property
        Private _isStopping As Boolean

        Private Property Starting As Boolean
            Get
                SyncLock Me
                    Return _starting
                End SyncLock
            End Get
            Set(value As Boolean)
                SyncLock Me
                    _starting = value
                End SyncLock
            End Set
        End Property
        Private _starting As Boolean

        ''' <summary>
        ''' Takes effect only while a run is in progress, so an idle runner does not carry a stop
        ''' request into its next Start.
        ''' </summary>
        Public Sub Finish()
            If (Me.IsProcessing) Then
                Me.IsStopping = True
            End If
        End Sub

        ''' <summary>
        ''' Always returns a new task, but marks the runner as starting only when it is not
        ''' processing or stopping. A task whose TryBeginRun finds no pending start, for example
        ''' while another run is active, ends at once.
        ''' </summary>
        Public Function Start() As Task
            If (Not Me.Starting) Then
                If (Not Me.IsProcessing) Then
                    If (Not Me.IsStopping) Then
                        Me.Starting = True
                    End If
                End If
            End If
            ' LongRunning asks the default scheduler for a dedicated thread, since one run may
            ' loop over many actions.
            Return Task.Factory.StartNew(
                  New Action(AddressOf Run),
                  CancellationToken.None,
                  TaskCreationOptions.LongRunning,
                  TaskScheduler.Default)
        End Function

        ''' <summary>
        ''' The check and the state change happen under one lock, so of several tasks started for
        ''' the same runner only one proceeds.
        ''' </summary>
        Private Function TryBeginRun() As Boolean
            SyncLock Me
                Dim canRun As Boolean = _starting AndAlso Not _isProcessing
                If (canRun) Then
                    _starting = False
                    _isProcessing = True
                End If
                Return canRun
            End SyncLock
        End Function

        Private Sub Run()

            If (TryBeginRun()) Then

                Try

                    Me.Starting = False
                    Me.IsProcessing = True
                    Me.IsStopping = False
                    ' Culture is set on the worker thread because CDate, date parsing and the
                    ' formats used by the actions depend on it.
                    Thread.CurrentThread.CurrentUICulture = CurrentCulture()
                    Thread.CurrentThread.CurrentCulture = CurrentCulture()

                    ' The first pick uses the current time. The LastExecution of that action,
                    ' which must have a value, is then used for every later pick in this run.
                    Dim last As Objects.AcaoItem = Me.RunNext(Date.Now)

                    If (last IsNot Nothing) Then
                        Dim lastMoment = last.LastExecution.Value
                        ' only performs the next execution if a previous execution date is available
                        While (Not Me.IsStopping) AndAlso (last IsNot Nothing)
                            ' Continues until no action is returned or Finish was called; the stop
                            ' request is checked only between actions.
                            last = Me.RunNext(lastMoment)
                        End While
                    End If

                Finally

                    ' Flags are cleared even when something throws, so the runner can start again
                    ' on the next call.
                    Me.IsStopping = False
                    Me.IsProcessing = False

                End Try

            End If

        End Sub

        ''' <summary>
        ''' A process runner takes the next record for its process, and the id-0 runner takes the
        ''' next reexecution relative to last. Returning Nothing ends the loop in Run.
        ''' </summary>
        Private Function RunNext(last As Date) As Objects.AcaoItem
            Dim result As Objects.AcaoItem
            Dim actionInfo As Objects.AcaoItem =
                    If(Me.ProcessId > 0,
                       Domain.AcaoItem.GetNextByProcess(Me.ProcessId),
                       Domain.AcaoItem.GetNextReexecution(last))
            If (actionInfo IsNot Nothing) Then
                Acao.ExecutaAcaoItem(actionInfo)
                result = actionInfo
            Else
                result = Nothing
            End If
            Return result
        End Function


        ''' <summary>
        ''' Culture comes from the system.web/globalization section: its Culture, or UICulture when
        ''' Culture is Nothing. Otherwise the WFTools.Language setting is used, with pt-BR as the
        ''' default. The result is cached in the shared field after the first call.
        ''' </summary>
        Private Shared Function CurrentCulture() As System.Globalization.CultureInfo
            If (_CurrentCulture Is Nothing) Then
                Dim section As Object = ConfigurationManager.GetSection("system.web/globalization")
                If (section IsNot Nothing) Then
                    Dim culture As String = If(CType(section, System.Web.Configuration.GlobalizationSection).Culture,
                            CType(section, System.Web.Configuration.GlobalizationSection).UICulture)
                    If (Not String.IsNullOrWhiteSpace(culture)) Then
                        _CurrentCulture = New System.Globalization.CultureInfo(culture)
                    End If
                End If
                If (_CurrentCulture Is Nothing) Then
                    _CurrentCulture = New System.Globalization.CultureInfo(Settings.GetSetting(Of String)("WFTools.Language", "pt-BR"))
                End If
            End If
            Return _CurrentCulture
        End Function

    End Class

    Private ReadOnly Property ProcessActionRunners As IDictionary(Of String, ScheduledProcessActionsRunner)
        Get
            Return _ProcessActionRunners
        End Get
    End Property

    ''' <summary>
    ''' Returns the cached runner for the process, or creates and stores one, under the lock so
    ''' concurrent callers share one instance. The function name serves as the return variable.
    ''' </summary>
    Private Function GetProcessActionRunner(processid As Integer) As ScheduledProcessActionsRunner

        SyncLock PROCESS_ACTION_RUNNERS_LOCK
            ' Process 12 maps to the key "P12", and reexecution to "P0".
            Dim key As String = String.Format("P{0}", processid)
            If (Not ProcessActionRunners.ContainsKey(key)) Then
                GetProcessActionRunner = New ScheduledProcessActionsRunner(processid)
                ProcessActionRunners.Add(key, GetProcessActionRunner)
            Else
                GetProcessActionRunner = ProcessActionRunners(key)
            End If
        End SyncLock

    End Function

#End Region


End Module
End Namespace
