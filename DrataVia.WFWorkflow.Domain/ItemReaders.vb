' Keeps each workflow item's reader rows matched to the users an access list resolves to, for both
' active and finished items. UpdateUsers selects a process's observer entries and passes each to
' UpdateReaders. UpdateReaders adds missing readers and deletes extra ones through
' ItemReadersAtivo or ItemReadersFinalizado, chosen by the entry's Finished flag. Reassign writes
' a new access list onto a process's items and rebuilds their readers, either inline or on a
' long-running task. The task stores its result, or its exception, in the cache under the key from
' GetCacheTag, and callers poll GetReassignResult with the returned identifier.
Imports System.Text
Imports System.Web
Imports DrataVia.Library
Imports DrataVia.Monitoring
Imports DrataVia.WFWorkflow.Domain.Tools
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Interfaces
Imports DrataVia.WFWorkflow.Objects.Listagem
Imports DrataVia.DataMapper
Imports DrataVia.DataMapper.DMPAttributes.Interfaces

Module ItemReaders
    Public Sub UpdateUsers(processId As Integer, includeFinished As Boolean)

        ' The base filter matches the process id; when finished entries are excluded, a Finished =
        ' False condition is ANDed onto it.
        Dim listFilter = Filter.CreateFilter(Expressions.CreateFilter("ProcessId", IListFilter.CompareType.Equals, processId, True))
        If (Not includeFinished) Then
            listFilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("Finished", IListFilter.CompareType.Equals, False, True)))
        End If

        ' Zero for both paging arguments and CacheType.None, so every matching entry is read fresh
        ' from the database.
        Dim lstProcessos = DataMapper.DBContext.ListItems(Of ItemProcessoObservadores)(Nothing, listFilter, Nothing, 0, 0, Nothing, True, CacheManagement.CacheType.None)

        If (lstProcessos Is Nothing OrElse (Not lstProcessos.Any)) Then Return
        ' Ordering by Finished handles active entries (False) before finished ones, then by item
        ' id. A failure on one entry does not stop the loop, because UpdateReaders catches and
        ' logs its own errors.
        For Each listItem In (From x In lstProcessos Order By x.Finished, x.ItemProcessId)
            UpdateReaders(listItem)
        Next
    End Sub

    ''' <summary>
    ''' newReaders is keyed by user id. Users missing from the stored rows are created one row at a
    ''' time, and stored rows whose user id is not a key are deleted.
    ''' </summary>
    Private Sub UpdateReaders(listItem As ItemProcessoObservadores)
        Dim readers As IEnumerable(Of IWItemReaders) = Nothing
        Dim newReaders As Dictionary(Of Integer, String) = Nothing
        Try
            newReaders = Dados.GetAllUsers(listItem.AccessList)
            'Inicio - Inclui os usuários no controle de item não Lidos
            If (Not listItem.Finished) Then
                ' readers is read once, before the inserts, so rows created in the loop below are
                ' not in it and are not touched by the deletion pass.
                readers = ItemReadersAtivo.List(listItem.ItemProcessId)
                For Each reader As Integer In newReaders.Keys
                    If Not ContainsReader(readers, reader) Then
                        Dim item As New DrataVia.WFWorkflow.Objects.ItemReaders
                        With item
                            .ItemProcessoId = listItem.ItemProcessId
                            .UserId = reader
                        End With
                        ItemReadersAtivo.Create(item)
                    End If
                Next
                For Each r In readers
                    If Not newReaders.ContainsKey(r.UserId) Then
                        ItemReadersAtivo.Delete(r.Id)
                    End If
                Next
            Else
                ' Same add-then-prune pass as the active branch, but against the finished-item
                ' store.
                readers = ItemReadersFinalizado.List(listItem.ItemProcessId)
                'Inicio - Inclui os usuários no controle de item Lidos
                For Each reader As Integer In newReaders.Keys
                    If Not ContainsReader(readers, reader) Then
                        Dim item As New DrataVia.WFWorkflow.Objects.ItemReadersFinalizado
                        With item
                            .ItemProcessoId = listItem.ItemProcessId
                            .UserId = reader
                        End With
                        ItemReadersFinalizado.Create(item)
                    End If
                Next
                'Final - Inclui os usuários no controle de item Lidos

                For Each r In readers
                    If Not newReaders.ContainsKey(r.UserId) Then
                        ItemReadersFinalizado.Delete(r.Id)
                    End If
                Next
            End If
            'Final - Inclui os usuários no controle de item não Lidos
        Catch ex As Exception
            ' The message records which inputs existed at the moment of failure. For example, an
            ' exception inside GetAllUsers logs both "Readers is empty" and "NewReaders is empty".
            Dim errMsg As New StringBuilder
            If (listItem Is Nothing) Then
                errMsg.AppendLine("listItem is null")
            Else
                errMsg.AppendLine($"listItem.ItemProcessId = {listItem.ItemProcessId}")
            End If
            If (readers Is Nothing OrElse readers.Count = 0) Then errMsg.AppendLine("Readers is empty")
            If (newReaders Is Nothing OrElse newReaders.Count = 0) Then errMsg.AppendLine("NewReaders is empty")
            errMsg.AppendLine(ex.ToString)

            Events.Raise(DrataVia.Monitoring.EventTypes.Error, "Domain.Observador.UpdateReaders()", errMsg.ToString, EventCodes.ObserverListUpdateError, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when some reader has the given user id; Nothing or an empty sequence gives
    ''' False. It is a linear scan on each call, so the add loops above cost about readers × users
    ''' comparisons.
    ''' </summary>
    Private Function ContainsReader(readers As IEnumerable(Of IWItemReaders), readerId As Integer) As Boolean
        Return (readers IsNot Nothing AndAlso readers.Count >= 1 AndAlso
            ((From readerInfo As IWItemReaders In readers Where readerInfo.UserId = readerId Select readerInfo).FirstOrDefault IsNot Nothing))
    End Function

    ''' <summary>Adiciona os usarios para os itens ativo</summary>
    Public Sub AddReaders(itemProcessoId As Integer, itemFinalizado As Boolean, users As IEnumerable(Of Integer))
        ' Passing Nothing for the modified list means no change records are collected.
        AddReaders(itemProcessoId, itemFinalizado, users, Nothing)
    End Sub

    ''' <summary>Adiciona os usarios para os itens e atualiza a lista de itens modificados</summary>
    Public Sub AddReaders(itemProcessoId As Integer, itemFinalizado As Boolean, users As IEnumerable(Of Integer), ByRef lstItemReadersModified As List(Of ItemReadersModified))
        ' Finished items keep their readers in ItemReadersFinalizado and active items in
        ' ItemReadersAtivo, so the flag decides which table is edited.
        If (itemFinalizado) Then
            ItemReadersFinalizado.AddReaders(itemProcessoId, users, lstItemReadersModified)
        Else
            ItemReadersAtivo.AddReaders(itemProcessoId, users, lstItemReadersModified)
        End If
    End Sub

    Public Sub ClearReaders(itemProcessoId As Integer, itemFinalizado As Boolean)
        If (itemFinalizado) Then
            ItemReadersFinalizado.ClearReaders(itemProcessoId)
        Else
            ItemReadersAtivo.ClearReaders(itemProcessoId)
        End If
    End Sub

    ''' <summary>
    ''' Carries everything ReassignItems needs onto the worker task, including the calling request's
    ''' HttpContext, because HttpContext.Current is not set on a background thread.
    ''' </summary>
    <Serializable()>
    Public Class ExecCfg
        Public Property ExecIdentifier As String
        Public Property ProcessId As Integer
        Public Property AccessList As String
        Public Property IncludeFinished As Boolean
        Public Property StartDate As Date
        Public Property EndDate As Date
        ''' <summary>
        ''' Delay in whole seconds before the worker starts its run; zero or less means no delay.
        ''' </summary>
        Public Property SleepSeconds As Integer
        Public Property Context As HttpContext
    End Class

    ''' <summary>
    ''' The BatchReassignWait setting picks the mode. At 0, the work runs inline and returns
    ''' Completed with its items. A positive N starts a task and polls the cache once a second for
    ''' up to N seconds. For example, with N = 5 a run taking 3 seconds is Completed on the third
    ''' poll, while one taking 8 seconds returns Pending with ExecIdentifier.
    ''' </summary>
    Public Function Reassign(processId As Integer, accessList As String, includeFinished As Boolean, startDate As Date, endDate As Date) As ItemReassignResult
        Dim r As New ItemReassignResult

        'Possibilidade de ter passado para a versão Async 
        'processo demora e executa em nova task
        'retorna um identificador do processo

        Try
            Dim execWait As Integer = Settings.GetSetting(Of Integer)("Lorvavex.Observers.BatchReassignWait", 0)
            If (execWait = 0) Then
                r.ExecutionStatus = ItemReassignResult.ExecStatus.Completed
                r.Items = ExecReassign(processId, accessList, includeFinished, startDate, endDate)
            Else
                Dim cfg As New ExecCfg With {
                    .AccessList = accessList,
                    .Context = HttpContext.Current,
                    .EndDate = endDate,
                    .ExecIdentifier = Guid.NewGuid.ToString,
                    .IncludeFinished = includeFinished,
                    .ProcessId = processId,
                    .StartDate = startDate,
                    .SleepSeconds = Settings.GetSetting(Of Integer)("Lorvavex.Markers.TestSleepSeconds", 0)}

                ' LongRunning hints the default scheduler to give the run its own thread. The task
                ' is not awaited, and its only output is the cache entry written by ReassignItems.
                Threading.Tasks.Task.Factory.StartNew(AddressOf ReassignItems, cfg, Threading.CancellationToken.None, Threading.Tasks.TaskCreationOptions.LongRunning, Threading.Tasks.TaskScheduler.Default)


                r.ExecutionStatus = ItemReassignResult.ExecStatus.Pending
                r.ExecIdentifier = cfg.ExecIdentifier

                'aguarda o tempo de espera por processamento do script
                For s = 1 To execWait
                    'Aguarda 1 segundo por iteração do for
                    Threading.Thread.Sleep(1000)

                    ' An Exception in the cache means the run failed, any other value is the list
                    ' of modified items, and Nothing means the run is still going.
                    Dim resultadoExec = CacheManagement.GetFromCache(GetCacheTag(cfg.ExecIdentifier))
                    If TypeOf resultadoExec Is Exception Then
                        r.ExecutionStatus = ItemReassignResult.ExecStatus.Error
                        Exit For
                    ElseIf (resultadoExec IsNot Nothing) Then
                        r.Items = CType(resultadoExec, IEnumerable(Of DrataVia.WFWorkflow.Objects.ItemReadersModified))
                        r.ExecutionStatus = ItemReassignResult.ExecStatus.Completed
                        Exit For
                    End If
                Next
            End If
        Catch ex As Exception
            ' Failures here, including the inline path's "User not found" exception, become an
            ' Error status instead of propagating to the caller.
            Events.Raise(EventTypes.Fatal, "ItemReaders.Reassign", ex.ToString, EventCodes.ObserverReassignError, Nothing)
            r.ExecutionStatus = ItemReassignResult.ExecStatus.Error
        End Try
        Return r
    End Function

    ''' <summary>
    ''' Writer and readers must build the same key. For example, identifier "abc" gives
    ''' "Lorvavex.Observers.ExecResult.abc".
    ''' </summary>
    Private Function GetCacheTag(identifier As String) As String
        Return $"Lorvavex.Observers.ExecResult.{identifier}"
    End Function

    ''' <summary>
    ''' Reads the same cache entry the worker writes. Nothing is reported as Pending, so an
    ''' identifier with no cached entry also reads as Pending.
    ''' </summary>
    Public Function GetReassignResult(execIdentifier As String) As ItemReassignResult
        Dim r As New ItemReassignResult

        'verifica se o processamento retornou
        Try
            Dim resultadoExec = CacheManagement.GetFromCache(GetCacheTag(execIdentifier))
            If (resultadoExec Is Nothing) Then
                r.ExecutionStatus = ItemReassignResult.ExecStatus.Pending
            ElseIf TypeOf resultadoExec Is Exception Then
                r.ExecutionStatus = ItemReassignResult.ExecStatus.Error
            Else
                r.ExecutionStatus = ItemReassignResult.ExecStatus.Completed
                r.Items = CType(resultadoExec, IEnumerable(Of DrataVia.WFWorkflow.Objects.ItemReadersModified))
            End If
        Catch ex As Exception
            Events.Raise(EventTypes.Fatal, "ItemReaders.GetReassignResult", ex.ToString, EventCodes.ObserverReassignError, Nothing)
            r.ExecutionStatus = ItemReassignResult.ExecStatus.Error
        End Try
        Return r
    End Function

    ''' <summary>
    ''' Task body. It sets the worker thread's culture and UI culture from
    ''' MarkerListTools.GetCulture, so culture-dependent code in the run uses that culture.
    ''' </summary>
    Private Sub ReassignItems(cfg As Object)
        Dim execCfg = TryCast(cfg, ExecCfg)
        System.Globalization.CultureInfo.CurrentCulture = Markers.MarkerListTools.GetCulture()
        System.Globalization.CultureInfo.CurrentUICulture = Markers.MarkerListTools.GetCulture()
        If execCfg.SleepSeconds > 0 Then
            Threading.Thread.Sleep(execCfg.SleepSeconds * 1000)
        End If

        ' Without an identifier there is no cache key to report the result under, so nothing runs.
        If Not String.IsNullOrWhiteSpace(execCfg?.ExecIdentifier) Then
            Dim items As Object

            ' A failure is logged and its exception is cached, so pollers see Erro, not Concluido.
            Try
                items = ExecReassign(execCfg.ProcessId, execCfg.AccessList, execCfg.IncludeFinished, execCfg.StartDate, execCfg.EndDate)
            Catch ex As Exception
                'Erro ao processar?
                Events.Raise(EventTypes.Fatal, "ItemReaders.ReassignItems", ex.ToString, EventCodes.ObserverReassignError, Nothing)
                items = ex
            End Try

            ' The captured request context is placed on this thread before saving, so
            ' CacheManagement sees the same HttpContext.Current as the request that started the
            ' run.
            HttpContext.Current = execCfg.Context
            ' The entry is kept for Markers.Settings.CacheTimespan, converted to whole seconds;
            ' for example, 10 minutes becomes 600.
            CacheManagement.SaveToCache(GetCacheTag(execCfg.ExecIdentifier), items, CInt(Markers.Settings.CacheTimespan.TotalSeconds), Nothing)

        End If
    End Sub

    ''' <summary>
    ''' Lists the process's items using includeFinished and the date range, then stamps each item
    ''' with the new access list. Each item is saved through the finished or active store, and its
    ''' readers are then replaced with the resolved users. The shared list collects the change
    ''' records produced by AddReaders.
    ''' </summary>
    Private Function ExecReassign(processId As Integer, accessList As String, includeFinished As Boolean, startDate As Date, endDate As Date) As IEnumerable(Of DrataVia.WFWorkflow.Objects.ItemReadersModified)
        Dim lstItemReadersModified As New List(Of DrataVia.WFWorkflow.Objects.ItemReadersModified)
        Dim items = ItemProcess.List(processId, 0, String.Empty, 0, String.Empty, includeFinished, startDate, endDate)
        Dim users = Engine.Execucao.GetAllUsers(accessList)

        ' This check runs before any item is touched, so an access list that resolves to no users
        ' leaves every item unchanged and surfaces as an exception.
        If (users Is Nothing OrElse users.Count = 0) Then
            Throw New Exception($"User not found for the AccessList ""{accessList}""")
        End If

        For Each i In items
            i.ListaAcesso = accessList
            If i.Finalizado Then
                ' What gets saved is a Min wrapper built from the cast item; the cast type follows
                ' the item's Finalizado flag.
                ItemProcessoFinalizado.Update(New DrataVia.WFWorkflow.Objects.ItemProcessoFinalizadoMin(CType(i, DrataVia.WFWorkflow.Objects.ItemProcessoFinalizado)))
            Else
                ItemProcessoAtivo.Update(New DrataVia.WFWorkflow.Objects.ItemProcessoMin(CType(i, DrataVia.WFWorkflow.Objects.ItemProcesso)))
            End If
            AddReaders(i.Id, i.Finalizado, users, lstItemReadersModified)
        Next
        Return lstItemReadersModified
    End Function


End Module
