' Exposes process-item operations as shared methods that mostly forward to the Domain and
' Domain.Engine layers, with nested classes for subprocesses, item actions and step items. The
' logic kept here is small: updates are routed by runtime type to the finished or active store,
' access lists are resolved to user ids before readers are added, and interval strings are turned
' into TimeSpans for deadline calculation through Domain.CalcPrazo. AddTimeSpan loads the step
' item, through the nested EtapaItem class, and then its process item, so both must exist before
' the calculator is built. Subprocess listing likewise picks active or finished storage from the
' item's Finalizado flag.
Imports DrataVia.WFWorkflow.Objects.ViewModels
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Domain.Listagens
Imports DrataVia.WFWorkflow.Domain.Engine

Public Class ItemProcesso

    Public Shared Function GetInfo(itemProcessoId As Integer) As Interfaces.IWItemProcesso

        Return Domain.ItemProcess.GetInfo(itemProcessoId)

    End Function

    ''' <summary>
    ''' Chooses the store by exact runtime type: only an object whose type is exactly
    ''' ItemProcessoFinalizado goes to the finished update, so a subclass of it falls to the active
    ''' branch, and a Nothing argument throws at GetType.
    ''' </summary>
    Public Shared Sub Update(itemProcessoInfo As Interfaces.IWItemProcesso)

        If itemProcessoInfo.GetType() Is GetType(ItemProcessoFinalizado) Then

            Dim infoFinalizado As ItemProcessoFinalizado = itemProcessoInfo

            Domain.ItemProcessoFinalizado.Update(infoFinalizado)

        Else

            ' Every other type is converted to Objects.ItemProcesso by an implicit cast, which
            ' throws InvalidCastException if the object is not one.
            Dim infoAtivo As Objects.ItemProcesso = itemProcessoInfo

            Domain.ItemProcessoAtivo.Update(infoAtivo)

        End If

    End Sub

    Public Shared Function List(itemWorkflowId As Integer) As IEnumerable(Of Interfaces.IWItemProcesso)

        Return Domain.ItemProcess.List(itemWorkflowId)

    End Function

    ''' <summary>
    ''' Same domain listing as the one-argument form, with processoId also handed to the domain
    ''' call.
    ''' </summary>
    Public Shared Function List(itemWorkflowId As Integer, processoId As Integer) As IEnumerable(Of Interfaces.IWItemProcesso)
        Return Domain.ItemProcess.List(itemWorkflowId, processoId)
    End Function

    Public Shared Function GetItemRelacionado(itemWorkflowInfo As Objects.ItemWorkflow, processoId As Integer, somenteAtivo As Boolean) As Interfaces.IWItemProcesso

        Return ControleItem.PegaItemRelacionado(itemWorkflowInfo, processoId, somenteAtivo)

    End Function

    ''' <summary>
    ''' Short form: the optional arguments take their defaults here and the three extra string
    ''' parameters are sent as empty strings, so this equals calling the full overload with those
    ''' values.
    ''' </summary>
    Public Shared Function GeraItemProcesso(userId As Integer, processoId As Integer, localidadeId As Integer, Optional areaOrigem As Integer = 1,
                                    Optional itemOrigem As Integer = 0, Optional itemName As String = "", Optional prioridade As Integer = 0,
                                    Optional statusInicial As String = "") _
                                As Objects.Execucao.RetornoGeracao

        Return ControleItem.GeraItemProcesso(userId, processoId, localidadeId, areaOrigem, itemOrigem, itemName, prioridade, statusInicial, "", "", "")

    End Function

    Public Shared Function GeraItemProcesso(userId As Integer, processoId As Integer, localidadeId As Integer, areaOrigem As Integer,
                                            itemOrigem As Integer, itemName As String, prioridade As Integer,
                                            statusInicial As String, param1 As String, param2 As String, param3 As String) _
                                As Objects.Execucao.RetornoGeracao

        Return ControleItem.GeraItemProcesso(userId, processoId, localidadeId, areaOrigem, itemOrigem, itemName, prioridade, statusInicial, param1, param2, param3)

    End Function

    ''' <summary>
    ''' compartilharAnexos defaults to an empty string and is forwarded unchanged to
    ''' ControleItem.AdicionaItemProcesso.
    ''' </summary>
    Public Shared Function AdicionaItemProcesso(itemInfo As Objects.ItemWorkflow, processoId As Integer, localidadeId As Integer, userId As Integer, prioridade As Integer, Optional compartilharAnexos As String = "") As Objects.Execucao.RetornoGeracao

        Return ControleItem.AdicionaItemProcesso(itemInfo, processoId, localidadeId, userId, prioridade, compartilharAnexos)

    End Function

    ''' <summary>
    ''' Each of the three Cria methods hands its record to the matching domain Create and returns
    ''' that Integer result unchanged.
    ''' </summary>
    Public Shared Function CriaRestricao(restricao As ItemRestricao) As Integer

        Return Domain.ItemRestricao.Create(restricao)

    End Function

    Public Shared Function CriaAcesso(acessoInfo As ItemAcesso) As Integer

        Return Domain.ItemAcesso.Create(acessoInfo)

    End Function

    Public Shared Function CriaExclusao(exclusaoInfo As ItemExclusao) As Integer

        Return Domain.ItemExclusao.Create(exclusaoInfo)

    End Function

    ''' <summary>
    ''' Kept for older callers; it accepts only the concrete Objects.ItemProcesso and forwards to
    ''' AddReaders.
    ''' </summary>
    <Obsolete("This method is obsolete ! Use AddReaders instead!")>
    Public Shared Sub AddObservadores(itemProcesso As Objects.ItemProcesso, listaAcesso As String)

        AddReaders(itemProcesso, listaAcesso)

    End Sub

    ''' <summary>
    ''' Resolves listaAcesso into user ids with Execucao.GetAllUsers and, only when at least one id
    ''' comes back, adds them keyed by the item's Id and Finalizado flag; a Nothing or empty result
    ''' leaves readers untouched.
    ''' </summary>
    Public Shared Sub AddReaders(itemProcesso As Interfaces.IWItemProcesso, listaAcesso As String)

        Dim list As Generic.List(Of Integer) = Domain.Engine.Execucao.GetAllUsers(listaAcesso)

        If list IsNot Nothing AndAlso list.Count() <> 0 Then

            Domain.ItemReaders.AddReaders(itemProcesso.Id, itemProcesso.Finalizado, list)

        End If

    End Sub

    ''' <summary>
    ''' Same effect as ClearReaders, restricted to the concrete Objects.ItemProcesso type.
    ''' </summary>
    <Obsolete("This method is Obsolete ! Use ClearReaders Instead!")>
    Public Shared Sub LimpaObservadores(itemProcesso As Objects.ItemProcesso)

        Domain.ItemReaders.ClearReaders(itemProcesso.Id, itemProcesso.Finalizado)

    End Sub

    ''' <summary>
    ''' Passes Finalizado along with Id, as AddReaders does, so the domain call receives the item's
    ''' active or finished state.
    ''' </summary>
    Public Shared Sub ClearReaders(itemProcesso As Interfaces.IWItemProcesso)

        Domain.ItemReaders.ClearReaders(itemProcesso.Id, itemProcesso.Finalizado)

    End Sub

    ''' <summary>
    ''' Looks up an item by its process id and counter value instead of by item id.
    ''' </summary>
    Public Shared Function GetItemByCounter(processoId As Integer, counterId As Integer) As Interfaces.IWItemProcesso

        Return Domain.ItemProcess.GetInfobyCounter(processoId, counterId)

    End Function

    ''' <summary>
    ''' Matches actions named SUBPROCESS_ASYNC_ followed by the activity id, e.g. activityId 12
    ''' gives SUBPROCESS_ASYNC_12, whose Status is Pendente; returns True if any such action exists
    ''' for the item.
    ''' </summary>
    Public Shared Function HasPendingSubProcess(itemProcessId As Integer, activityId As Integer) As Boolean

        Return Domain.AcaoItem.ListbyItem(itemProcessId).Where(Function(f) f.Nome = $"SUBPROCESS_ASYNC_{activityId}" And f.Status = Constantes.StatusAcao.Pendente).Select(Function(f) f).Any()

    End Function

    Public Shared Function ListSubProcessesByScope(itemProcessId As Integer, scope As String) As IEnumerable(Of Interfaces.IWSubprocess)

        Return Domain.ItemSubProcess.ListAllByScope(itemProcessId, scope)

    End Function

    ''' <summary>
    ''' Lists pending events for the item and step, then keeps those whose SubProcessId equals
    ''' subProcessID, so passing 0 matches only events with SubProcessId 0.
    ''' </summary>
    Public Shared Function HasPendingEvents(itemProcessId As Integer, stepItemId As Integer, subProcessID As Integer) As Boolean

        Dim list As IEnumerable(Of EventoPendente) = Domain.EventoPendente.List(itemProcessId, stepItemId)

        ' A Nothing list counts as no pending events.
        If list Is Nothing Then Return False

        Return list.Where(Function(e) e.SubProcessId = subProcessID).Any()

    End Function

    ''' <summary>
    ''' Defaults to the Full history log level.
    ''' </summary>
    Public Shared Function ListaEventosExecutados(itemProcessoId As Integer) As IEnumerable(Of ProcessItemHistory)

        Return ListaEventosExecutados(itemProcessoId, Constantes.HistoryLogLevel.Full)

    End Function

    Public Shared Function ListaEventosExecutados(itemProcessoId As Integer, logLevel As Constantes.HistoryLogLevel) As IEnumerable(Of ProcessItemHistory)

        Return EventosItem.ListaEventosExecutados(itemProcessoId, logLevel)

    End Function

    Public Shared Function ContaExecucoesAtividade(itemProcessoId As Integer, atividadeId As Integer) As Integer

        Return Domain.ItemExecucao.ContaExecucoesAtividade(itemProcessoId, atividadeId)

    End Function

    ''' <summary>
    ''' Parses a text interval: a numeric string means whole days, "h:m" means hours and minutes,
    ''' and anything else yields Nothing, which as a Date is Date.MinValue.
    ''' </summary>
    Public Shared Function AddTimeSpan(stepItemId As Integer, startDate As Date, interval As String) As Date

        If IsNumeric(interval) Then

            ' CInt rounds, so "3" adds 3 days and "2.5" becomes 2 days under banker's rounding.
            Return AddTimeSpan(stepItemId, startDate, TimeSpan.FromDays(CInt(interval)), Domain.CalcPrazo.SpanType.days)

        Else

            If interval.Contains(":") Then

                ' Only the first two colon parts are read, so both "1:30" and "1:30:45" give 1
                ' hour 30 minutes; a non-numeric part fails the implicit String to Integer
                ' conversion.
                Dim hours As Integer = interval.Split(":"c)(0)
                Dim minutes As Integer = interval.Split(":"c)(1)

                Return AddTimeSpan(stepItemId, startDate, New TimeSpan(hours, minutes, 0), Domain.CalcPrazo.SpanType.hours)

            End If

        End If

        Return Nothing

    End Function

    Public Shared Function AddTimeSpan(stepItemId As Integer, startDate As DateTime, interval As TimeSpan) As Date

        Return AddTimeSpan(stepItemId, startDate, interval, Domain.CalcPrazo.SpanType.none)

    End Function

    ''' <summary>
    ''' Needs both the step item and its process item: the step supplies the step id and the owning
    ''' item id, the item supplies process id and location, and these with startDate configure
    ''' CalcPrazo.
    ''' </summary>
    Public Shared Function AddTimeSpan(stepItemId As Integer, startDate As DateTime, interval As TimeSpan, type As Domain.CalcPrazo.SpanType) As Date

        Dim itemEtapaInfo As Objects.EtapaItem = EtapaItem.GetInfo(stepItemId)

        ' An unknown id counts as missing whether the lookup returns Nothing or an object with Id
        ' 0.
        If itemEtapaInfo Is Nothing OrElse itemEtapaInfo.Id = 0 Then

            Throw New Exception("Cannot retrieve Stepitem data for " & stepItemId)

        End If

        Dim itemProcessoInfo As Interfaces.IWItemProcesso = GetInfo(itemEtapaInfo.ItemProcessoId)

        If itemProcessoInfo Is Nothing OrElse itemProcessoInfo.Id = 0 Then

            Throw New Exception("Cannot retrieve Item data for " & stepItemId)

        End If

        Dim calculator As New Domain.CalcPrazo(itemProcessoInfo.ProcessoId, itemEtapaInfo.EtapaId, itemProcessoInfo.Localidade, startDate)

        ' AddTimespan moves the calculator's BaseDate, so BaseDate has to be read after this call
        ' to get the result.
        calculator.AddTimespan(interval, type)

        Return calculator.BaseDate

    End Function

    ''' <summary>
    ''' Same string parsing as AddTimeSpan, e.g. "4" is 4 days and "2:15" is 2 hours 15 minutes;
    ''' other text gives Date.MinValue.
    ''' </summary>
    Public Shared Function AddProcessTimeSpan(processId As Integer, startDate As Date, interval As String) As Date

        If IsNumeric(interval) Then

            Return AddProcessTimeSpan(processId, startDate, TimeSpan.FromDays(CInt(interval)), Domain.CalcPrazo.SpanType.days)

        Else

            If interval.Contains(":") Then

                Dim hours As Integer = interval.Split(":"c)(0)
                Dim minutes As Integer = interval.Split(":"c)(1)

                Return AddProcessTimeSpan(processId, startDate, New TimeSpan(hours, minutes, 0), Domain.CalcPrazo.SpanType.hours)

            End If

        End If

        Return Nothing

    End Function

    Public Shared Function AddProcessTimeSpan(processId As Integer, startDate As DateTime, interval As TimeSpan) As Date

        Return AddProcessTimeSpan(processId, startDate, interval, Domain.CalcPrazo.SpanType.none)

    End Function

    ''' <summary>
    ''' Despite the name, processId must be an item process id, as the exception text states; the
    ''' real process id and the location are taken from that item.
    ''' </summary>
    Public Shared Function AddProcessTimeSpan(processId As Integer, startDate As DateTime, interval As TimeSpan, type As Domain.CalcPrazo.SpanType) As Date

        Dim processItem As Interfaces.IWItemProcesso = GetInfo(processId)

        If processItem Is Nothing OrElse processItem.Id = 0 Then

            Throw New Exception($"Cannot retrieve item process data for {processId}. This method works with ItemProcessId, not ProcessId.")

        End If

        ' Step id 0 is passed because no step item is involved in this calculation.
        Dim calculator As New Domain.CalcPrazo(processItem.ProcessoId, 0, processItem.Localidade, startDate)

        calculator.AddTimespan(interval, type)

        Return calculator.BaseDate

    End Function

    ''' <summary>
    ''' Unlike AddProcessTimeSpan, processId goes straight into CalcPrazo as the process id with no
    ''' lookup, and the location defaults to 1 when not given.
    ''' </summary>
    Public Shared Function AddWorkDays(processId As Integer, startDate As DateTime, daysToAdd As Integer, Optional locationId As Integer = 1) As Date

        Dim calculator As New Domain.CalcPrazo(processId, 0, locationId, startDate)

        calculator.AddDays(daysToAdd)

        Return calculator.BaseDate

    End Function

    Public Shared Sub ReativaItemProcesso(itemProcessoId As Integer)

        Domain.Engine.ControleItem.ReativaItemProcesso(itemProcessoId)

    End Sub

    Public Shared Sub MoveItemParaEtapa(itemProcesso As Objects.ItemProcesso, etapaId As Integer, subprocessId As Integer, userId As Integer)

        Domain.Engine.ControleItem.MoveItemParaEtapa(itemProcesso, etapaId, subprocessId, userId)

    End Sub

    ''' <summary>
    ''' Shared wrappers over Domain.ItemSubProcess for an item's subprocesses.
    ''' </summary>
    Public Class SubProcess

        Public Shared Function GetInfo(subprocessId As Integer) As Interfaces.IWSubprocess

            Return Domain.ItemSubProcess.GetInfo(subprocessId)

        End Function

        Public Shared Sub Update(ItemInfo As Interfaces.IWSubprocess)

            Domain.ItemSubProcess.Update(ItemInfo)

        End Sub

        Public Shared Sub BatchUpdate(allItems As IEnumerable(Of Interfaces.IWSubprocess))

            Domain.ItemSubProcess.BatchUpdate(allItems)

        End Sub

        ''' <summary>
        ''' ByRef lets the domain Create replace the caller's reference; the Integer it returns is
        ''' passed back unchanged.
        ''' </summary>
        Public Shared Function Create(ByRef ItemInfo As Interfaces.IWSubprocess) As Integer

            Return Domain.ItemSubProcess.Create(ItemInfo)

        End Function

        Public Shared Function GetSiblingsAndChildren(subprocessId As Integer) As IEnumerable(Of Integer)

            Return Domain.ItemSubProcess.GetSiblingsAndChildren(subprocessId)

        End Function

        ''' <summary>
        ''' ToList materializes the domain sequence so callers receive a List they can index and
        ''' modify.
        ''' </summary>
        Public Shared Function GetRelatedIds(subprocessId As Integer) As Generic.List(Of Integer)

            Return Domain.ItemSubProcess.GetRelatedIds(subprocessId).ToList()

        End Function

        ''' <summary>
        ''' Returns a subprocess id only for loop subprocesses: missing params, no step item, a
        ''' SubProcessId of 0, an unknown subprocess or one with IsLoopItem False all give 0; e.g.
        ''' SubProcessId 7 that is a loop item returns 7.
        ''' </summary>
        Public Shared Function GetSubProcessId(ItemParams As Objects.Execucao.ItemParametro) As Integer

            If ItemParams Is Nothing OrElse ItemParams.EtapaItem Is Nothing OrElse ItemParams.EtapaItem.SubProcessId = 0 Then

                Return 0

            End If

            Dim subprocessInfo As Interfaces.IWSubprocess = GetInfo(ItemParams.EtapaItem.SubProcessId)

            If subprocessInfo Is Nothing OrElse Not subprocessInfo.IsLoopItem Then

                Return 0

            End If

            Return ItemParams.EtapaItem.SubProcessId

        End Function

        Public Shared Sub ClearPending(activityId As Integer, parentSubProcessId As Integer, itemprocessId As Integer)

            Domain.ItemSubProcess.ClearPending(activityId, parentSubProcessId, itemprocessId)

        End Sub

        Public Shared Function GetNextSubProcessId(itemprocessId As Integer, activityId As Integer, currentSubProcessId As Integer) As Integer

            Return Domain.ItemSubProcess.GetNextSubProcessId(itemprocessId, activityId, currentSubProcessId)

        End Function

        Public Shared Function GetUserSubprocesses(itemProcessInfo As Interfaces.IWItemProcesso, userId As Integer) As IEnumerable(Of Integer)

            Return Domain.ItemSubProcess.GetUserSubprocesses(itemProcessInfo, userId)

        End Function

        ''' <summary>
        ''' Loads the item only to read Finalizado; an unknown item returns Nothing rather than an
        ''' empty sequence.
        ''' </summary>
        Public Shared Function List(itemProcessId As Integer) As IEnumerable(Of Interfaces.IWSubprocess)
            Dim itemProcessInfo As Interfaces.IWItemProcesso = Domain.ItemProcess.GetInfo(itemProcessId)
            If itemProcessInfo Is Nothing Then Return Nothing

            Return List(itemProcessId, itemProcessInfo.Finalizado)
        End Function

        ''' <summary>
        ''' Finished items are read through ListFinished and all others through ListActive.
        ''' </summary>
        Public Shared Function List(itemProcessId As Integer, itemFinished As Boolean) As IEnumerable(Of Interfaces.IWSubprocess)

            Return If(Not itemFinished, Domain.ItemSubProcess.ListActive(itemProcessId), Domain.ItemSubProcess.ListFinished(itemProcessId))

        End Function

    End Class

    ''' <summary>
    ''' Wrappers over Domain.AcaoItem, plus schedule creation through Domain.AgendamentoItem.
    ''' </summary>
    Public Class AcaoItem

        ''' <summary>
        ''' An action is looked up by the pair of item process id and prazoId.
        ''' </summary>
        Public Shared Function GetInfo(itemProcessoId As Integer, prazoId As Integer) As Objects.AcaoItem

            Return Domain.AcaoItem.GetInfo(itemProcessoId, prazoId)

        End Function

        Public Shared Function Create(ByRef itemInfo As Objects.AcaoItem) As Integer

            Return Domain.AcaoItem.Create(itemInfo)

        End Function

        Public Shared Function List(itemProcessId As Integer) As IEnumerable(Of Objects.AcaoItem)

            Return Domain.AcaoItem.ListbyItem(itemProcessId)

        End Function

        Public Shared Sub Update(itemInfo As Objects.AcaoItem)

            Domain.AcaoItem.Update(itemInfo)

        End Sub

        Public Shared Sub Delete(acaoItemId As Integer)

            Domain.AcaoItem.Delete(acaoItemId)

        End Sub

        Public Shared Function CreateAgendamento(agendamentoInfo As AgendamentoItem) As Integer

            Return Domain.AgendamentoItem.Create(agendamentoInfo)

        End Function

    End Class

    ''' <summary>
    ''' Step item wrappers; inside ItemProcesso the name EtapaItem resolves to this nested class,
    ''' which is how AddTimeSpan loads its step item without users.
    ''' </summary>
    Public Class EtapaItem

        Public Shared Function ListAttached(userId As Integer) As IEnumerable(Of Objects.EtapaItem)

            Return Domain.EtapaItem.ListAttached(userId)

        End Function

        ''' <summary>
        ''' Only whether preloadProperties has any entries matters: any non-empty list turns on user
        ''' loading, and the names in it are never read.
        ''' </summary>
        Public Shared Function List(Optional itemProcessoId As Integer = -1, Optional etapaId As Integer = -1, Optional ativas As Boolean = False, Optional usuCriador As Integer = 0, Optional preloadProperties As Generic.List(Of String) = Nothing) As Generic.IEnumerable(Of Objects.EtapaItem)

            Dim withUsers As Boolean = False

            If preloadProperties IsNot Nothing AndAlso preloadProperties.Any() Then withUsers = True

            Return Domain.EtapaItem.List(itemProcessoId, etapaId, ativas, usuCriador, withUsers)

        End Function

        ''' <summary>
        ''' As in List, a non-empty preloadProperties (a list of names) just means include users.
        ''' Typed Object so that GetInfo(id, Nothing) is not ambiguous with the Boolean form; it
        ''' goes there, with the same result (no users).
        ''' </summary>
        Public Shared Function GetInfo(etapaItemId As Integer, Optional preloadProperties As Object = Nothing) As Objects.EtapaItem

            Dim withUsers As Boolean = False

            ' A non-Nothing value that is not an IEnumerable(Of String) fails the CType with
            ' InvalidCastException.
            If preloadProperties IsNot Nothing AndAlso CType(preloadProperties, Generic.IEnumerable(Of String)).Any() Then withUsers = True

            Return Domain.EtapaItem.GetInfo(etapaItemId, withUsers)

        End Function

        Public Shared Function GetInfo(etapaItemId As Integer, includeUsers As Boolean) As Objects.EtapaItem

            Return Domain.EtapaItem.GetInfo(etapaItemId, includeUsers)

        End Function

        Public Shared Sub Create(ByRef etapaItemInfo As Objects.EtapaItem)

            Domain.EtapaItem.Create(etapaItemInfo)

        End Sub

        ''' <summary>
        ''' Reassigns the step item's editor entry from fromUser to toUser.
        ''' </summary>
        Public Shared Sub UpdateEditor(etapaItemId As Integer, fromUser As Integer, toUser As Integer)

            Domain.EtapaItemEditors.UpdateUser(etapaItemId, fromUser, toUser)

        End Sub

        Public Shared Sub Delete(etapaItemId As Integer)

            Domain.EtapaItem.Delete(etapaItemId)

        End Sub

        Public Shared Sub Update(ItemInfo As Objects.EtapaItem)

            Domain.EtapaItem.Update(ItemInfo)

        End Sub

        ''' <summary>
        ''' etapaItem is ByRef so Execucao.AddUsuarios can replace the caller's step item object.
        ''' </summary>
        Public Shared Sub AddEditors(ByRef etapaItem As Objects.EtapaItem, usuarios As Generic.List(Of Integer))

            Domain.Engine.Execucao.AddUsuarios(etapaItem, usuarios)

        End Sub

        Public Shared Function AddEditor(itemInfo As EtapaItemEditors) As Integer

            Return Domain.EtapaItemEditors.Create(itemInfo)

        End Function

        Public Shared Sub DeleteEditor(itemEditorId As Integer)

            Domain.EtapaItemEditors.Delete(itemEditorId)

        End Sub

        Public Shared Function ListEditors(etapaItemId As Integer) As IEnumerable(Of EtapaItemEditors)

            Return Domain.EtapaItemEditors.List(etapaItemId)

        End Function

    End Class

End Class
