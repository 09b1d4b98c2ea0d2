' Performs the same reads and writes as ItemProcessoAtivo for Objects.ItemProcessoFinalizado
' records, with the same filter building and the same rule that default arguments add no
' condition. It differs in three ways. A counter lookup with no match returns Nothing. Delete
' always passes the linked workflow item to ItemWorkflow.DeleteOrphan. Create and Update raise no
' monitoring event and make no analytics call.
Imports DrataVia.DataMapper
Imports DrataVia.WFWorkflow.Objects

Public Module ItemProcessoFinalizado

    ''' <summary>
    ''' The type is qualified with Objects because the unqualified name ItemProcessoFinalizado
    ''' refers to this module.
    ''' </summary>
    Public Function GetInfo(ByVal itemId As Int32, Optional ByVal preloadProperties As List(Of String) = Nothing) As Objects.ItemProcessoFinalizado
        Return DBContext.GetItem(Of Objects.ItemProcessoFinalizado)(itemId, Nothing, preloadProperties)
    End Function

    ''' <summary>
    ''' Zero matches return Nothing, one returns it, and more than one throws. Only items matching
    ''' Item.Id NotNull are searched, since List adds that condition.
    ''' </summary>
    Public Function GetInfobyCounter(ByVal processoId As Int32, ByVal itemCounterId As Int32) As Objects.ItemProcessoFinalizado
        Dim listInfo = List(processoId:=processoId, counterId:=itemCounterId)
        If listInfo.Count() = 0 Then
            Return Nothing
        ElseIf listInfo.Count() = 1 Then
            Return listInfo(0)
        Else
            Throw New Exception("Duplicated item id for process " & processoId & " - Item Id : " & itemCounterId)
        End If
    End Function

    ''' <summary>
    ''' Loading before deleting keeps Item.Id available for the orphan cleanup after the row is
    ''' removed. A missing item, or an Id below 1, returns without deleting, and no flag skips the
    ''' cleanup.
    ''' </summary>
    Public Sub Delete(ByVal itemId As Integer)
        Dim itemInfo As Objects.ItemProcessoFinalizado = GetInfo(itemId)
        If itemInfo Is Nothing Then
            Exit Sub
        End If
        If itemInfo.Id < 1 Then
            Exit Sub
        End If
        DBContext.DeleteItem(Of Objects.ItemProcessoFinalizado)(itemId.ToString())

        'Delete de workflow...
        ItemWorkflow.DeleteOrphan(itemInfo.Item.Id)

    End Sub

    ''' <summary>
    ''' Uses the same conditions as ItemProcessoAtivo.List: -1 or blank leaves a condition out, and
    ''' itemWorkflowId at 0 or below becomes Item.Id NotNull. Results are sorted on DataInicio.
    ''' </summary>
    Public Function List(Optional ByVal itemWorkflowId As Integer = 0, Optional ByVal processoId As Int32 = -1, Optional ByVal counterId As Int32 = -1, Optional ByVal status As String = "") As IEnumerable(Of Objects.ItemProcessoFinalizado)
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
        Return DBContext.ListItems(Of Objects.ItemProcessoFinalizado)(_sortList, _filter)
    End Function

    ''' <summary>
    ''' ProcessoId is required. DataInicio gets a range, &gt;= or &lt;= bound depending on which
    ''' dates differ from DateTime.MinValue, their default. Name and status match as %text%
    ''' substrings, and ownerId 0 means any owner.
    ''' </summary>
    Public Function List(
                         ByVal processoId As Int32,
                         ByVal ownerId As Int32,
                         ByVal itemName As String,
                         ByVal itemId As Integer,
                         ByVal txtStatus As String,
                         Optional ByVal dateStart As DateTime = Nothing,
                         Optional ByVal dateEnd As DateTime = Nothing) As IEnumerable(Of Objects.ItemProcessoFinalizado)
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
        Return DBContext.ListItems(Of Objects.ItemProcessoFinalizado)(ListFilter:=_filter)
    End Function

    ''' <summary>
    ''' Inserts without events or analytics, and the returned Id is read from itemInfo after
    ''' AddItem.
    ''' </summary>
    Public Function Create(ByRef itemInfo As Objects.ItemProcessoFinalizado) As Integer
        DBContext.AddItem(Of Objects.ItemProcessoFinalizado)(itemInfo)
        Return itemInfo.Id
    End Function

    Public Sub Update(ByRef itemInfo As Objects.ItemProcessoFinalizado)
        DBContext.UpdateItem(Of Objects.ItemProcessoFinalizado)(itemInfo)
    End Sub

    ''' <summary>
    ''' Wraps the single reduced record in a list because the update goes through
    ''' DBContext.BulkUpdate.
    ''' </summary>
    Public Sub Update(ByRef itemInfo As ItemProcessoFinalizadoMin)
        Dim lst = New List(Of ItemProcessoFinalizadoMin) From {itemInfo}
        DBContext.BulkUpdate(lst)
    End Sub

End Module
