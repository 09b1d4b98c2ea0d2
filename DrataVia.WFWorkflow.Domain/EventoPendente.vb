' Wraps the generic DataMapper for pending-event records: fetch by id through the default cache,
' delete, insert, update, and a filtered list sorted by ExecOrder. List builds one filter tree
' rooted at the process-item id and ANDs optional step and identifier conditions onto it. When the
' identifier condition yields nothing, List reruns the same tree without it.
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.Library.CacheManagement
Imports DrataVia.DataMapper

Public Module EventoPendente

    Public Function GetInfo(itemId As Integer) As DrataVia.WFWorkflow.Objects.EventoPendente
        Return DataMapper.GetItem(Of DrataVia.WFWorkflow.Objects.EventoPendente)(itemId, Nothing, Nothing, CacheType.Default)
    End Function

    Public Sub Delete(itemId As Integer)
        ' The integer id is passed to DeleteItem as its string form.
        DataMapper.DeleteItem(Of DrataVia.WFWorkflow.Objects.EventoPendente)(itemId.ToString)
    End Sub

    ''' <summary>
    ''' Returns the Id read from the object after AddItem runs, so the result is whatever value
    ''' AddItem leaves in Id.
    ''' </summary>
    Public Function Create(ByRef itemInfo As DrataVia.WFWorkflow.Objects.EventoPendente) As Integer
        DataMapper.AddItem(Of DrataVia.WFWorkflow.Objects.EventoPendente)(itemInfo)
        Return itemInfo.Id
    End Function
    Public Sub Update(itemInfo As DrataVia.WFWorkflow.Objects.EventoPendente)
        DataMapper.UpdateItem(Of DrataVia.WFWorkflow.Objects.EventoPendente)(itemInfo)
    End Sub

    Public Function List(itemProcessoId As Integer, etapaItemId As Integer, Optional ByVal identiFier As String = "") As IEnumerable(Of DrataVia.WFWorkflow.Objects.EventoPendente)
        Dim filterItem As DataMapper.DMPAttributes.FilterItem = DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateFilter("ItemProcessoId", DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Equal, itemProcessoId))
        ' A step id of zero or less adds no step condition, so every pending event of the process
        ' item matches.
        If etapaItemId > 0 Then
            filterItem.AndFilter.Add(DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateFilter("EtapaItemId", DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Equal, etapaItemId)))
        End If
        ' A Nothing, empty or whitespace-only identifier skips identifier filtering entirely.
        If String.IsNullOrWhiteSpace(identiFier) Then
            Return DataMapper.ListItems(Of DrataVia.WFWorkflow.Objects.EventoPendente)(DataMapper.Sort.CreateSortList("ExecOrder"), filterItem)
        Else
            Dim identifierFilter = DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateFilter("Identifier", DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Equal, identiFier))
            filterItem.AndFilter.Add(identifierFilter)
            Dim eventList = DataMapper.ListItems(Of DrataVia.WFWorkflow.Objects.EventoPendente)(DataMapper.Sort.CreateSortList("ExecOrder"), filterItem)
            ' Fallback: the identifier condition is removed from the same filter tree and the
            ' query runs again. For example, if "X" matches none of 3 events on the item, all 3
            ' are returned instead of an empty list.
            If eventList Is Nothing OrElse eventList.Count = 0 Then
                filterItem.AndFilter.Remove(identifierFilter)
                eventList = DataMapper.ListItems(Of DrataVia.WFWorkflow.Objects.EventoPendente)(DataMapper.Sort.CreateSortList("ExecOrder"), filterItem)
            End If
            Return eventList
        End If
    End Function

End Module
