' Builds the execution history of a process item as one entry per distinct event, with the time it
' ran and who ran it. The public entry passes subprocess 0, which means no subprocess filter. The
' item is loaded first. A finished item reads only the finalized history; an active item reads the
' live history and then its execution records. Every path sorts rows by recording time, subprocess
' and id, then hands each row to AddToList. AddToList shares a list of seen event ids and a cache
' of executors across one listing, so the first occurrence of each event wins.
Imports DrataVia.WFWorkflow.Domain.Tools
Imports DrataVia.WFWorkflow.Objects

Namespace Listagens
Public Class EventosItem

    Public Shared Function ListaEventosExecutados(itemProcessoId As Integer, logLevel As Objects.Constantes.HistoryLogLevel) As IEnumerable(Of ViewModels.ProcessItemHistory)
        ' Zero as subProcessId makes every subprocess filter below accept all rows.
        Return ListaEventosExecutados(itemProcessoId, logLevel, 0)
    End Function

    Friend Shared Function ListaEventosExecutados(itemProcessoId As Integer,
                                                  logLevel As Objects.Constantes.HistoryLogLevel,
                                                  subProcessId As Integer
                                                  ) As IEnumerable(Of ViewModels.ProcessItemHistory)

        ' The typed Nothing picks the GetInfo overload that takes a List(Of String).
        Dim itemProcesso = Domain.ItemProcess.GetInfo(itemProcessoId, CType(Nothing, List(Of String)))

        If ReferenceEquals(itemProcesso, Nothing) Then

            ' An unknown item yields Nothing rather than an empty list, so callers must check for
            ' it.
            Return Nothing

        ElseIf itemProcesso.Item.DataFim.HasValue Then

            ' A value in DataFim marks the item as finished, so only finalized history is read.
            Return ListaEventosFinalizado(itemProcesso, logLevel, subProcessId)

        Else
            Return ListaEventosAtivo(itemProcesso, subProcessId)
        End If

    End Function

    Private Shared Function ListaEventosFinalizado(itemProcesso As Objects.Interfaces.IWItemProcesso,
                                                   logLevel As Objects.Constantes.HistoryLogLevel,
                                                   subProcessId As Integer
                                                   ) As IEnumerable(Of ViewModels.ProcessItemHistory)

        Dim eventos = Domain.HistoricoFinalizado.List(itemProcesso.Item.Id, -1, -1, -1, itemProcesso.ProcessoId, logLevel)

        Dim listaDeEventos As New List(Of ViewModels.ProcessItemHistory)
        Dim eventsAdded As New List(Of Integer)
        Dim executores As New Dictionary(Of Integer, ViewModels.Identity)

        If Not ReferenceEquals(eventos, Nothing) AndAlso eventos.Any Then
            ' Rows with EventoId of zero or below are dropped. Ascending order means the earliest
            ' recording of a repeated event is the one kept.
            Dim eventosOrdenados = (From e In eventos Where e.EventoId > 0 Order By e.Gravacao.Value Ascending, e.SubProcessId Ascending, e.Id Ascending).ToArray

            For i = 0 To eventosOrdenados.Count - 1
                Dim item = eventosOrdenados(i)

                If subProcessId = 0 OrElse item.SubProcessId = subProcessId Then
                    AddToList(listaDeEventos, executores, eventsAdded, item.EventoId, item.UsrExecutor, item.Gravacao.Value)
                End If

            Next

        End If

        Return listaDeEventos
    End Function

    Private Shared Function ListaEventosAtivo(itemProcesso As Objects.Interfaces.IWItemProcesso, subProcessId As Integer) As IEnumerable(Of ViewModels.ProcessItemHistory)

        Dim execucoes = Domain.ItemExecucao.List(itemProcesso.Id)
        ' This call always uses ClientComplete, so the caller's logLevel only changes the output
        ' for finished items.
        Dim historicos = Domain.HistoricoItem.List(itemProcesso.Item.Id, -1, -1, -1, itemProcesso.ProcessoId, False, Objects.Constantes.HistoryLogLevel.ClientComplete)

        Dim listaDeEventos As New List(Of ViewModels.ProcessItemHistory)
        Dim executores As New Dictionary(Of Integer, ViewModels.Identity)

        Dim eventsAdded As New List(Of Integer)

        If Not ReferenceEquals(historicos, Nothing) AndAlso historicos.Any Then
            Dim eventosOrdenados = (From e In historicos Order By e.Gravacao.Value Ascending, e.SubProcessId Ascending, e.Id Ascending).ToArray
            For i = 0 To eventosOrdenados.Count - 1
                Dim item = eventosOrdenados(i)

                If subProcessId = 0 OrElse item.SubProcessId = subProcessId Then
                    AddToList(listaDeEventos, executores, eventsAdded, item.EventoId, item.UsrExecutor, item.Gravacao.Value)
                End If
            Next
        End If

        ' Executions are added after history, so an event already taken from history keeps its
        ' history time and executor. For example, event 7 recorded at 10:00 and executed at 10:05
        ' appears once, at 10:00. Events found only in executions are appended after all history
        ' entries.
        If Not ReferenceEquals(execucoes, Nothing) AndAlso execucoes.Any Then

            Dim execucoesOrdenadas = (From e In execucoes Order By e.DataExecucao, e.SubProcessId, e.Id).ToArray

            For i = 0 To execucoesOrdenadas.Count - 1
                Dim item = execucoesOrdenadas(i)

                If subProcessId = 0 OrElse item.SubProcessId = subProcessId Then
                    AddToList(listaDeEventos, executores, eventsAdded, item.EventoId, item.UserId, item.DataExecucao.Value)
                End If

            Next
        End If

        Return listaDeEventos
    End Function

    Private Shared Sub AddToList(ByRef returnList As List(Of ViewModels.ProcessItemHistory),
                                 ByRef executores As Dictionary(Of Integer, ViewModels.Identity),
                                 eventsAdded As List(Of Integer),
                                 eventoId As Integer, userId As Integer, dataExecucao As DateTime)
        ' Duplicate event ids are ignored, and so are ids of zero or below.
        If eventoId > 0 AndAlso Not eventsAdded.Contains(eventoId) Then

            Dim historico As New ViewModels.ProcessItemHistory
            Dim executor As ViewModels.Identity

            ' Entries for the same user share one cached Identity instance, so the user name is
            ' fetched once per user per listing.
            If Not executores.ContainsKey(userId) Then

                executor = New ViewModels.Identity
                executor.Id = userId
                executor.IdentityType = String.Empty
                executor.Name = Dados.GetUserName(userId)

                executores.Add(userId, executor)

            Else
                executor = executores(userId)
            End If

            historico.DateExecuted = dataExecucao
            historico.EventId = eventoId
            historico.Executor = executor

            returnList.Add(historico)
            ' Recording the id here makes any later call with the same event id do nothing.
            eventsAdded.Add(eventoId)

        End If
    End Sub

End Class
End Namespace
