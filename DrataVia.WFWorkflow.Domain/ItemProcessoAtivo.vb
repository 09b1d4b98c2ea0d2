' Reads and writes ItemProcesso records through DBContext: lookups by key or by process and
' counter, filtered lists and counts, the latest start date of a process, and create, update and
' delete. Each query builds one root FilterItem and appends more conditions to its AndFilter, and
' an argument left at its default (-1, 0 or blank) adds no condition. Full-item writes are
' followed by analytics calls, and creation also raises a monitoring event. Delete can also pass
' the linked workflow item's id to ItemWorkflow.DeleteOrphan.
Imports DrataVia.DataMapper
Imports DrataVia.WFWorkflow.Objects

Public Module ItemProcessoAtivo

    ''' <summary>
    ''' Loads one item by its key, passing preloadProperties to DBContext.GetItem unchanged and
    ''' Nothing as the second argument.
    ''' </summary>
    Public Function GetInfo(ByVal itemId As Int32, Optional ByVal preloadProperties As List(Of String) = Nothing) As ItemProcesso
        Return DBContext.GetItem(Of ItemProcesso)(itemId, Nothing, preloadProperties)
    End Function

    ''' <summary>
    ''' Reuses List, so only items with an Item.Id NotNull condition are searched. Any result count
    ''' other than exactly one throws, zero included, whereas
    ''' ItemProcessoFinalizado.GetInfobyCounter returns Nothing for zero.
    ''' </summary>
    Public Function GetInfobyCounter(ByVal processoId As Int32, ByVal itemCounterId As Int32) As ItemProcesso
        Dim listInfo = List(processoId:=processoId, counterId:=itemCounterId)
        If listInfo.Count() = 1 Then
            Return listInfo(0)
        Else
            Throw New Exception("Duplicated item id for process " & processoId & " - Item Id : " & itemCounterId)
        End If
    End Function

    ''' <summary>
    ''' The item is loaded before deleting because its Item.Id is still needed for DeleteOrphan
    ''' after the row is gone. An id that loads nothing, or loads an Id below 1, makes the call do
    ''' nothing; CheckWorkflow False skips the workflow cleanup.
    ''' </summary>
    Public Sub Delete(ByVal itemId As Integer, Optional CheckWorkflow As Boolean = True)
        Dim itemInfo As ItemProcesso = GetInfo(itemId)
        If itemInfo Is Nothing Then
            Exit Sub
        End If
        If itemInfo.Id < 1 Then
            Exit Sub
        End If
        DBContext.DeleteItem(Of ItemProcesso)(itemId.ToString())
        If CheckWorkflow Then
            'Delete de workflow...
            ItemWorkflow.DeleteOrphan(itemInfo.Item.Id)
        End If
    End Sub

    ''' <summary>
    ''' Fetches at most one ItemProcessoMin row for the process, ordered on DataInicio. It returns
    ''' DateTime.MinValue when there is no row or that row has no start date, so callers compare
    ''' against MinValue rather than Nothing.
    ''' </summary>
    Public Function GetLastExec(ByVal processId As Integer) As DateTime
        Dim item = DBContext.ListItems(Of ItemProcessoMin)(Sort.CreateSortList("DataInicio", False), Filter.CreateFilter(Expressions.CreateFilter("ProcessoId", DMPAttributes.Interfaces.IListFilter.CompareType.Igual, processId)), MaximumRows:=1).FirstOrDefault()
        If item Is Nothing OrElse Not item.DataInicio.HasValue Then
            Return DateTime.MinValue
        Else
            Return item.DataInicio.Value
        End If
    End Function

    ''' <summary>
    ''' Results are sorted on DataInicio. With itemWorkflowId at 0 or below, the root condition
    ''' becomes Item.Id NotNull instead of an equality. Example: List(processoId:=7) yields Item.Id
    ''' NotNull AND ProcessoId = 7.
    ''' </summary>
    Public Function List(Optional ByVal itemWorkflowId As Integer = 0, Optional ByVal processoId As Int32 = -1, Optional ByVal counterId As Int32 = -1, Optional ByVal status As String = "") As IEnumerable(Of ItemProcesso)
        Dim _sortList = Sort.CreateSortList("DataInicio", True)
        Dim _filter As DMPAttributes.FilterItem = Nothing

        If itemWorkflowId > 0 Then
            _filter = Filter.CreateFilter(Expressions.CreateFilter("Item.Id", DMPAttributes.Interfaces.IListFilter.CompareType.Igual, itemWorkflowId))
        Else
            _filter = Filter.CreateFilter(Expressions.CreateFilter("Item.Id", DMPAttributes.Interfaces.IListFilter.CompareType.NotNull, itemWorkflowId))
        End If

        If processoId <> -1 Then _filter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("ProcessoId", DMPAttributes.Interfaces.IListFilter.CompareType.Igual, processoId)))
        If counterId <> -1 Then _filter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("CounterId", DMPAttributes.Interfaces.IListFilter.CompareType.Igual, counterId)))
        If Not String.IsNullOrWhiteSpace(status) Then _filter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("Item.Status", DMPAttributes.Interfaces.IListFilter.CompareType.Igual, status)))
        Return DBContext.ListItems(Of ItemProcesso)(_sortList, _filter)
    End Function

    ''' <summary>
    ''' ProcessoId is always a condition. DataInicio gets a range, &gt;= or &lt;= bound depending on
    ''' which dates differ from DateTime.MinValue (their default), so passing MinValue also means no
    ''' bound. Name and status match as %text% substrings, ownerId 0 means any owner, and no sort
    ''' order is passed.
    ''' </summary>
    Public Function List(
                         ByVal processoId As Int32,
                         ByVal ownerId As Int32,
                         ByVal itemName As String,
                         ByVal itemId As Integer,
                         ByVal txtStatus As String,
                         Optional ByVal dateStart As DateTime = Nothing,
                         Optional ByVal dateEnd As DateTime = Nothing) As IEnumerable(Of ItemProcesso)
        Dim _filter = Filter.CreateFilter(Expressions.CreateFilter("ProcessoId", DMPAttributes.Interfaces.IListFilter.CompareType.Igual, processoId))

        If dateStart <> Nothing And dateEnd <> Nothing Then
            _filter.AndFilter.Add(
                Filter.CreateFilter(
                    Expressions.CreateRangeFilter(PropertyName:="DataInicio", LowValue:=dateStart, HighValue:=dateEnd)))
        ElseIf dateStart <> Nothing Then
            _filter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("DataInicio", DMPAttributes.Interfaces.IListFilter.CompareType.MaiorOuIgual, dateStart)))
        ElseIf dateEnd <> Nothing Then
            _filter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("DataInicio", DMPAttributes.Interfaces.IListFilter.CompareType.MenorOuIgual, dateEnd)))
        End If

        If Not String.IsNullOrWhiteSpace(itemName) Then _filter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("Item.Nome", DMPAttributes.Interfaces.IListFilter.CompareType.Contem, "%" & itemName & "%")))
        If Not String.IsNullOrWhiteSpace(txtStatus) Then _filter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("Item.Status", DMPAttributes.Interfaces.IListFilter.CompareType.Contem, "%" & txtStatus & "%")))
        If ownerId <> 0 Then _filter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("Item.UsuOwner", DMPAttributes.Interfaces.IListFilter.CompareType.Igual, ownerId)))
        Return DBContext.ListItems(Of ItemProcesso)(ListFilter:=_filter)
    End Function

    ''' <summary>
    ''' Returns at most itemCount finished items, and an uncached count picks the path. Above 5000
    ''' matches, the database sorts on DataFim and returns only itemCount rows. At 5000 or fewer,
    ''' all of them are loaded and ordered by DataFimExec descending in memory. Example: 4000
    ''' matches with itemCount 10 loads all 4000 and keeps 10.
    ''' </summary>
    Public Function ListClosed(itemCount As Integer) As IEnumerable(Of ItemProcesso)
        Dim _filter = Filter.CreateFilter(Expressions.CreateFilter("Finalizado", DMPAttributes.Interfaces.IListFilter.CompareType.Igual, True))
        If DBContext.CountItems(Of ItemProcesso)(ListFilter:=_filter, Cache:=Library.CacheManagement.CacheType.NoCache) > 5000 Then
            Return DBContext.ListItems(Of ItemProcesso)(SortFields:=Sort.CreateSortList("DataFim", False), ListFilter:=_filter, MaximumRows:=itemCount)
        Else
            Return (From a In DBContext.ListItems(Of ItemProcesso)(ListFilter:=_filter)
                    Select a
                   Order By a.DataFimExec
                   Descending Take itemCount)
        End If
    End Function

    ''' <summary>
    ''' Counts with the same conditions as the first List overload, so the two agree only while
    ''' their filter code stays identical.
    ''' </summary>
    Public Function Count(Optional ByVal itemWorkflowId As Integer = 0, Optional ByVal processoId As Int32 = -1, Optional ByVal counterId As Int32 = -1, Optional ByVal status As String = "") As Integer
        Dim _filter As DMPAttributes.FilterItem = Nothing

        If itemWorkflowId > 0 Then
            _filter = Filter.CreateFilter(Expressions.CreateFilter("Item.Id", DMPAttributes.Interfaces.IListFilter.CompareType.Igual, itemWorkflowId))
        Else
            _filter = Filter.CreateFilter(Expressions.CreateFilter("Item.Id", DMPAttributes.Interfaces.IListFilter.CompareType.NotNull, itemWorkflowId))
        End If

        If processoId <> -1 Then _filter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("ProcessoId", DMPAttributes.Interfaces.IListFilter.CompareType.Igual, processoId)))
        If counterId <> -1 Then _filter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("CounterId", DMPAttributes.Interfaces.IListFilter.CompareType.Igual, counterId)))
        If Not String.IsNullOrWhiteSpace(status) Then _filter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("Item.Status", DMPAttributes.Interfaces.IListFilter.CompareType.Igual, status)))
        Return DBContext.CountItems(Of ItemProcesso)(ListFilter:=_filter)
    End Function

    ''' <summary>
    ''' AddItem runs first, so the itemInfo.Id used in the event and returned is read after the
    ''' insert. The event and analytics record follow only if AddItem returns without throwing.
    ''' </summary>
    Public Function Create(ByRef itemInfo As ItemProcesso) As Integer
        DBContext.AddItem(Of ItemProcesso)(itemInfo)
        Monitoring.Events.Raise(Monitoring.EventTypes.Workflow, "CreateItem", $"New ItemProcess Created {itemInfo.Id}", Monitoring.EventCodes.WorkflowItemCreated, Nothing)
        Analytics.AnalyticsManager.CreateProcessAnalytics(itemInfo)
        Return itemInfo.Id
    End Function

    Public Sub Update(ByRef itemInfo As ItemProcesso)
        DBContext.UpdateItem(Of ItemProcesso)(itemInfo)
        Analytics.AnalyticsManager.UpdateProcessAnalytics(itemInfo)
    End Sub

    ''' <summary>
    ''' Saves the reduced record through BulkUpdate with a one-element list, and unlike the
    ''' ItemProcesso overload it makes no analytics call.
    ''' </summary>
    Public Sub Update(itemInfo As ItemProcessoMin)
        Dim lst = New List(Of ItemProcessoMin) From {itemInfo}
        DBContext.BulkUpdate(lst)
    End Sub

    ''' <summary>
    ''' For callers holding the interface (the execution parameters): the overload of the item's
    ''' own type does the update.
    ''' </summary>
    Public Sub Update(itemInfo As Interfaces.IWItemProcesso)
        ' Any implementation other than ItemProcessoMin is cast to ItemProcesso, so a third type
        ' throws InvalidCastException here.
        If TypeOf itemInfo Is ItemProcessoMin Then
            Update(DirectCast(itemInfo, ItemProcessoMin))
        Else
            Dim item = DirectCast(itemInfo, ItemProcesso)
            Update(item)
        End If
    End Sub

End Module
