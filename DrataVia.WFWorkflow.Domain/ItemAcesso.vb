' Stores access rows for workflow items through DataMapper. Create deletes the matching rows for
' the same item, step and subprocess before it adds the new one, so each Acesso group keeps only
' the latest row. The other methods forward directly to DataMapper.
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.Library.CacheManagement
Imports DrataVia.DataMapper

Public Module ItemAcesso

    Public Function GetInfo(itemId As Integer) As DrataVia.WFWorkflow.Objects.ItemAcesso
        Return DataMapper.GetItem(Of DrataVia.WFWorkflow.Objects.ItemAcesso)(itemId, Nothing, Nothing, CacheType.Default)
    End Function

    Public Sub Delete(itemId As Integer)
        DataMapper.DeleteItem(Of DrataVia.WFWorkflow.Objects.ItemAcesso)(itemId.ToString)
    End Sub

    ''' <summary>
    ''' Replaces rather than appends. Existing rows for the same Item, EtapaId and SubProcessId are
    ''' deleted first, but only rows in the same group: "MNG!"-prefixed Acesso values or all others.
    ''' Acesso must not be Nothing.
    ''' </summary>
    Public Function Create(ByRef ItemInfo As DrataVia.WFWorkflow.Objects.ItemAcesso) As Integer
        ' ItemInfo.Item must not be Nothing, because its Id is read here and again in the deletion
        ' check.
        Dim filterItem As DataMapper.DMPAttributes.FilterItem = DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateFilter("Item.Id", DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Equal, Iteminfo.Item.Id))
        filterItem.AndFilter.Add(DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateFilter("EtapaId", DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Equal, Iteminfo.EtapaId)))
        filterItem.AndFilter.Add(DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateFilter("SubProcessId", DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Equal, Iteminfo.SubProcessId)))
        ' For example, Acesso "MNG!x" clears only existing "MNG!" rows for this item, step and
        ' subprocess. A non-prefixed value clears every other row and leaves the "MNG!" rows in
        ' place.
        If ItemInfo.Acesso.StartsWith("MNG!") Then
            filterItem.AndFilter.Add(DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateFilter("Acesso", DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.StartsWith, "MNG!%")))
        Else
            filterItem.AndFilter.Add(DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateFilter("Acesso", DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.NotLike, "MNG!%")))
        End If
        ' The candidates are read through the second-level cache before anything is deleted.
        Dim existingItems = DataMapper.ListItems(Of DrataVia.WFWorkflow.Objects.ItemAcesso)(Nothing, filterItem, Nothing, 0, 0, Nothing, True, CacheType.SecondLevel)
        If Not existingItems Is Nothing Then
            For Each existingItem In existingItems
                ' Rows are re-checked against item, step and subprocess before deletion. The
                ' Acesso group comes only from the filter.
                If existingItem.Item.Id = Iteminfo.Item.Id AndAlso _
                    existingItem.EtapaId = Iteminfo.EtapaId AndAlso _
                    existingItem.SubProcessId = Iteminfo.SubProcessId Then
                    DataMapper.DeleteItem(Of DrataVia.WFWorkflow.Objects.ItemAcesso)(existingItem)
                End If
            Next
        End If
        ' The add comes after the deletions, so the new row is never one of the deletion
        ' candidates.
        DataMapper.AddItem(Of DrataVia.WFWorkflow.Objects.ItemAcesso)(itemInfo)
        Return ItemInfo.Id
    End Function
    Public Sub Update(ByRef ItemInfo As DrataVia.WFWorkflow.Objects.ItemAcesso)
        ' ItemInfo is ByRef, but this method only forwards it to UpdateItem.
        DataMapper.UpdateItem(Of DrataVia.WFWorkflow.Objects.ItemAcesso)(itemInfo)
    End Sub

End Module
