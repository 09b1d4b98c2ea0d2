' Writes and reads history entries for workflow items. Both Create overloads fill a new
' HistoricoItem and insert it through DataMapper. The first derives item, process, status and step
' fields from a step item and/or process item. The second takes a workflow item directly and
' zeroes every step-related field. List and GetLastExecution query by Item.Id with different sort
' settings. EliminaAtivos bypasses DataMapper and runs a stored procedure on the "WFWorkflow" data
' context.
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Interfaces
Imports DrataVia.Library.CacheManagement
Imports DrataVia.DataMapper
Imports DrataVia.DataAccess
Imports DrataVia.DataAccess.Controls

Public Module HistoricoItem

    Public Sub Create(etapaItem As WFWorkflow.Objects.EtapaItem, itemProcesso As IWItemProcesso, logMessage As String, logLevel As Constantes.HistoryLogLevel, Optional tipoAcao As Constantes.ComponenteProcesso = Constantes.ComponenteProcesso.Evento, Optional ByVal acaoId As Integer = 0, Optional ByVal eventoId As Integer = 0, Optional ByVal executorId As Integer = 0)
        ' At least one of the two arguments is required. With only a step item, the process item
        ' is loaded through its ItemProcessoId.
        If itemProcesso Is Nothing AndAlso etapaItem Is Nothing Then
            Throw New Exception("Cannot record history information without stepItem or process Item information!")
        End If
        If itemProcesso Is Nothing AndAlso Not etapaItem Is Nothing Then
            itemProcesso = Domain.ItemProcess.GetInfo(etapaItem.ItemProcessoId)
        End If
        Dim historyInfo As New WFWorkflow.Objects.HistoricoItem
        With historyInfo
            .AcaoId = acaoId
            .Ativo = True
            ' Left keeps at most the first 250 characters, returns shorter text unchanged, and
            ' turns Nothing into an empty string.
            .Descricao = Left(logMessage, 250)
            .EventoId = eventoId
            .Gravacao = Now
            ' Item and Status come from the process item's workflow item, so the entry stores that
            ' item's status at logging time.
            .Item = itemProcesso.Item
            .LogLevel = logLevel
            .ProcessoId = itemProcesso.ProcessoId
            .Status = itemProcesso.Item.Status
            .TipoAcao = tipoAcao
            .UsrExecutor = executorId
            ' Step fields are set only when a step item was given; otherwise they keep the values
            ' the new object starts with.
            If Not etapaItem Is Nothing Then
                .EtapaId = etapaItem.EtapaId
                .EtapaItemId = etapaItem.Id
                .SubProcessId = etapaItem.SubProcessId
            End If
        End With
        DataMapper.AddItem(Of WFWorkflow.Objects.HistoricoItem)(historyInfo)
    End Sub

    ''' <summary>
    ''' Overload for entries not tied to a step. Action, event and step ids are fixed at 0, TipoAcao
    ''' is Nenhum, and a Nothing status is stored as an empty string.
    ''' </summary>
    Public Sub Create(itemWorkflow As WFWorkflow.Objects.ItemWorkflow, logMessage As String, logLevel As Constantes.HistoryLogLevel, Optional ProcessoId As Integer = 0, Optional Status As String = Nothing, Optional ByVal executorId As Integer = 0)
        Dim historyInfo As New WFWorkflow.Objects.HistoricoItem
        With historyInfo
            .AcaoId = 0
            .Ativo = True
            .Descricao = Left(logMessage, 250)
            .EventoId = 0
            .Gravacao = Now
            .Item = itemWorkflow
            .LogLevel = logLevel
            .ProcessoId = ProcessoId
            .Status = If(Status Is Nothing, String.Empty, Status)
            .TipoAcao = Constantes.ComponenteProcesso.Nenhum
            .UsrExecutor = executorId
            .EtapaId = 0
            .EtapaItemId = 0
            .SubProcessId = 0
        End With
        DataMapper.AddItem(Of WFWorkflow.Objects.HistoricoItem)(historyInfo)
    End Sub

    ''' <summary>
    ''' -1 is the "no filter" sentinel for etapaId, etapaItemId, eventoId and processoId, while 0 is
    ''' a real value. For example, etapaId 0 matches entries written by the workflow-item Create
    ''' overload, which stores EtapaId 0.
    ''' </summary>
    Public Function List(itemWorkflowId As Integer, Optional ByVal etapaId As Integer = -1, Optional etapaItemId As Integer = -1, Optional ByVal eventoId As Integer = -1, Optional ByVal processoId As Integer = -1, Optional ByVal somenteAtivos As Boolean = False, Optional ByVal nivel As Constantes.HistoryLogLevel = Constantes.HistoryLogLevel.Information) As IEnumerable(Of WFWorkflow.Objects.HistoricoItem)
        Dim sortList As List(Of DataMapper.DMPAttributes.Interfaces.ISortCriteria) = DataMapper.Sort.CreateSortList("Gravacao")
        ' Id is the secondary key, so entries with identical Gravacao still come back in a fixed
        ' order.
        sortList.Add(DataMapper.Sort.CreateSortCriteria("Id"))
        Dim filterItem As DataMapper.DMPAttributes.FilterItem = DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateFilter("Item.Id", DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Equal, itemWorkflowId))
        If etapaId <> -1 Then
            filterItem.AndFilter.Add(DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateFilter("EtapaId", DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Equal, etapaId)))
        End If
        If etapaItemId <> -1 Then
            filterItem.AndFilter.Add(DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateFilter("EtapaItemId", DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Equal, etapaItemId)))
        End If
        If eventoId <> -1 Then
            filterItem.AndFilter.Add(DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateFilter("EventoId", DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Equal, eventoId)))
        End If
        If processoId <> -1 Then
            filterItem.AndFilter.Add(DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateFilter("ProcessoId", DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Equal, processoId)))
        End If
        If somenteAtivos Then
            filterItem.AndFilter.Add(DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateFilter("Ativo", DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Equal, True)))
        End If
        ' The level condition is always applied and keeps entries whose LogLevelInt is at least
        ' CInt(nivel). With the default Information, entries with a lower numeric level are
        ' excluded.
        filterItem.AndFilter.Add(DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateFilter("LogLevelInt", DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.GreaterOrEqual, CInt(nivel))))
        Return DataMapper.ListItems(Of WFWorkflow.Objects.HistoricoItem)(sortList, filterItem)
    End Function

    Public Function GetLastExecution(itemWorkflowId As Integer) As WFWorkflow.Objects.HistoricoItem
        ' Gravacao then Id are both sorted with the False flag, the opposite of the flag List
        ' uses.
        Dim sortList As List(Of DataMapper.DMPAttributes.Interfaces.ISortCriteria) = DataMapper.Sort.CreateSortList("Gravacao", False)
        sortList.Add(DataMapper.Sort.CreateSortCriteria("Id", False))
        Dim filterItem As DataMapper.DMPAttributes.FilterItem = DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateFilter("Item.Id", DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Equal, itemWorkflowId))
        ' The third argument is left empty and 1 is passed fourth. FirstOrDefault returns Nothing
        ' when the item has no history rows.
        Dim list = DataMapper.ListItems(Of WFWorkflow.Objects.HistoricoItem)(sortList, filterItem, , 1)
        Return list.FirstOrDefault
    End Function

    ''' <summary>
    ''' Calls wpr_UpdateHistoryStatus with the workflow-item, step and subprocess ids as numeric
    ''' parameters. ExecuteScalar's return value is discarded.
    ''' </summary>
    Public Sub EliminaAtivos(itemWorkflowId As Integer, etapaId As Integer, subProcessId As Integer)
        Dim daCommand As New DACommand
        daCommand.CommandText = "wpr_UpdateHistoryStatus"
        daCommand.CommandType = System.Data.CommandType.StoredProcedure
        daCommand.Parameters.Add(New DAParameter("@ITEMWORKFLOWID", itemWorkflowId, DATypes.DANumber))
        daCommand.Parameters.Add(New DAParameter("@ETAPAID", etapaId, DATypes.DANumber))
        daCommand.Parameters.Add(New DAParameter("@SUBPROCESSOID", subProcessId, DATypes.DANumber))
        DAContext.ExecuteScalar("WFWorkflow", daCommand)
    End Sub

End Module
