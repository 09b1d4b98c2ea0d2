' Workflow items live in two stores: active items (ItemWorkflow objects) and finished items
' (ItemWorkflowFinalizado objects). The ItemWorkflow module gives one view over both. Lookups try
' the active store first and fall back to the finished one, Delete removes from both, and List and
' ListChildren merge the two result sets. ItemWorkflowAtivo and ItemWorkflowFinalizado wrap access
' to a single store. DeleteOrphan and GetRelativeItemPath build on the combined GetInfo.
Imports DrataVia.ValdaRex.Management

Public Module ItemWorkflow
    Public Function GetInfo(itemId As Integer, Optional preloadProperties As List(Of String) = Nothing) As DrataVia.WFWorkflow.Objects.Interfaces.IWItemWorkflow
        Dim itemInfo As DrataVia.WFWorkflow.Objects.Interfaces.IWItemWorkflow

        ' The finished store is read only when the active lookup returns Nothing, so an id present
        ' in both yields the active item.
        itemInfo = DrataVia.WFWorkflow.Domain.ItemWorkflowAtivo.GetInfo(itemId, preloadProperties)
        If itemInfo IsNot Nothing Then
            Return itemInfo
        Else
            itemInfo = DrataVia.WFWorkflow.Domain.ItemWorkflowFinalizado.GetInfo(itemId, preloadProperties)
            Return itemInfo
        End If
    End Function
    Public Function FindInfo(propertyName As String, propertyValue As String, Optional preloadProperties As List(Of String) = Nothing) As DrataVia.WFWorkflow.Objects.Interfaces.IWItemWorkflow
        Dim itemInfo As DrataVia.WFWorkflow.Objects.Interfaces.IWItemWorkflow

        ' Same active-then-finished order as GetInfo, both reads through the application cache.
        itemInfo = DrataVia.DataMapper.DBContext.FindItem(Of DrataVia.WFWorkflow.Objects.ItemWorkflow)(propertyName, propertyValue, Nothing, preloadProperties, DrataVia.Library.CacheManagement.CacheType.AppCache)
        If itemInfo IsNot Nothing Then
            Return itemInfo
        Else
            itemInfo = DrataVia.DataMapper.DBContext.FindItem(Of DrataVia.WFWorkflow.Objects.ItemWorkflowFinalizado)(propertyName, propertyValue, Nothing, preloadProperties, DrataVia.Library.CacheManagement.CacheType.AppCache)
            Return itemInfo
        End If
    End Function

    Public Sub Delete(itemId As Integer)
        ' Both deletes always run, whichever store holds the item; the active delete also removes
        ' analytics stats first.
        DrataVia.WFWorkflow.Domain.ItemWorkflowAtivo.Delete(itemId)
        DrataVia.WFWorkflow.Domain.ItemWorkflowFinalizado.Delete(itemId)
    End Sub


    Public Sub Update(ItemInfo As DrataVia.WFWorkflow.Objects.Interfaces.IWItemWorkflow)
        ' The generic argument is the interface type, not a concrete item class.
        DrataVia.DataMapper.DBContext.UpdateItem(Of DrataVia.WFWorkflow.Objects.Interfaces.IWItemWorkflow)(ItemInfo)
    End Sub
    Public Sub DeleteOrphan(itemWorkflowId As Integer)
        Dim PreloadProperties As New List(Of String)
        Dim itemInfo As DrataVia.WFWorkflow.Objects.Interfaces.IWItemWorkflow

        ' Asking for Processos(0).CounterId preloads the Processos collection that the check below
        ' reads.
        PreloadProperties.Add("Processos(0).CounterId")
        itemInfo = DrataVia.WFWorkflow.Domain.ItemWorkflow.GetInfo(itemWorkflowId, PreloadProperties)
        If itemInfo IsNot Nothing Then
            ' An id below 1 is never deleted, even when loaded.
            If itemInfo.Id >= 1 Then
                ' Example: Processos Nothing or with 0 entries means the item is deleted from both
                ' stores; 1 or more entries keeps it.
                If itemInfo.Processos Is Nothing OrElse itemInfo.Processos.Count < 1 Then
                    DrataVia.WFWorkflow.Domain.ItemWorkflow.Delete(itemWorkflowId)
                End If
            End If
        End If
    End Sub
    Public Function GetRelativeItemPath(itemId As Integer) As String
        Dim itemInfo As DrataVia.WFWorkflow.Objects.Interfaces.IWItemWorkflow

        ' Returns Nothing through the overload below when no item is found in either store.
        itemInfo = DrataVia.WFWorkflow.Domain.ItemWorkflow.GetInfo(itemId)
        Return GetRelativeItemPath(itemInfo)
    End Function
    Public Function GetRelativeItemPath(itemInfo As DrataVia.WFWorkflow.Objects.Interfaces.IWItemWorkflow) As String
        Dim processoInfo As DrataVia.WFWorkflow.Objects.Processo
        Dim RelativeItemPath As String = Nothing

        If itemInfo IsNot Nothing Then
            ' ProcessoOrigem is used as the process id; the lines below assume a process is
            ' returned.
            processoInfo = DrataVia.WFWorkflow.Domain.Processo.GetInfo(itemInfo.ProcessoOrigem)
            ' Example: process Alias Abc with Id 7 and item Id 42 gives the area data path plus
            ' Workflow/Abc_007/Item_0042. Ids are zero-padded to 3 and 4 digits, longer ids keep
            ' all digits, and every backslash becomes a forward slash.
            RelativeItemPath = System.IO.Path.Combine(Area.GetDataPath(processoInfo.AreaId), "Workflow", String.Format("{0}_{1}", processoInfo.Alias, processoInfo.Id.ToString("000")), String.Format("Item_{0}", itemInfo.Id.ToString("0000"))).Replace("\", "/")
        End If

        Return RelativeItemPath
    End Function

    Public Function List(Optional processoId As Integer = 0, Optional dataLimite As Date? = Nothing, Optional itemStatus As String = Nothing, Optional itemOrigemId As Integer = 0, Optional includeFinished As Boolean = True) As IEnumerable(Of DrataVia.WFWorkflow.Objects.Interfaces.IWItemWorkflow)
        Dim items As IEnumerable(Of DrataVia.WFWorkflow.Objects.ItemWorkflow)
        Dim itemsFinished As IEnumerable(Of DrataVia.WFWorkflow.Objects.ItemWorkflowFinalizado)

        ' The same sort list and filter object are reused for both store queries.
        Dim sortList = DrataVia.DataMapper.Sort.CreateSortList("DataInicio", True)

        Dim filter As DrataVia.DataMapper.DMPAttributes.FilterItem = Nothing
        If processoId > 0 Then
            ' Only criteria with values count (0, Nothing and blank status are skipped). The first
            ' present one becomes the root filter and each later one is added to its AndFilter.
            ' Example: processoId 3 and status X give root ProcessoOrigem = 3 with AndFilter
            ' Status = X.
            filter = DrataVia.DataMapper.Filter.CreateFilter(DrataVia.DataMapper.Expressions.CreateFilter("ProcessoOrigem", DrataVia.DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Equal, processoId))
        End If
        If dataLimite IsNot Nothing Then
            ' Keeps items whose DataFim is on or before dataLimite.
            Dim _filter = DrataVia.DataMapper.Filter.CreateFilter(DrataVia.DataMapper.Expressions.CreateFilter("DataFim", DrataVia.DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.LessEqual, dataLimite))
            If filter Is Nothing Then
                filter = _filter
            Else
                filter.AndFilter.Add(_filter)
            End If
        End If
        If System.String.IsNullOrWhiteSpace(itemStatus) = False Then
            If filter Is Nothing Then
                filter = DrataVia.DataMapper.Filter.CreateFilter(DrataVia.DataMapper.Expressions.CreateFilter("Status", DrataVia.DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Equal, itemStatus))
            Else
                filter.AndFilter.Add(DrataVia.DataMapper.Filter.CreateFilter(DrataVia.DataMapper.Expressions.CreateFilter("Status", DrataVia.DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Equal, itemStatus)))
            End If
        End If
        If itemOrigemId > 0 Then
            If filter Is Nothing Then
                filter = DrataVia.DataMapper.Filter.CreateFilter(DrataVia.DataMapper.Expressions.CreateFilter("ItemOrigem", DrataVia.DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Equal, itemOrigemId))
            Else
                filter.AndFilter.Add(DrataVia.DataMapper.Filter.CreateFilter(DrataVia.DataMapper.Expressions.CreateFilter("ItemOrigem", DrataVia.DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Equal, itemOrigemId)))
            End If
        End If

        items = DrataVia.DataMapper.DBContext.ListItems(Of DrataVia.WFWorkflow.Objects.ItemWorkflow)(sortList, filter)
        ' With includeFinished False only active items are returned.
        If Not includeFinished Then
            Return items
        End If

        itemsFinished = DrataVia.DataMapper.DBContext.ListItems(Of DrataVia.WFWorkflow.Objects.ItemWorkflowFinalizado)(sortList, filter)
        ' When one side is empty the other is returned as fetched, without the merge below; if
        ' both are Nothing, Nothing is returned.
        If itemsFinished Is Nothing OrElse itemsFinished.Count = 0 Then
            Return items
        ElseIf items Is Nothing OrElse items.Count = 0 Then
            Return itemsFinished
        End If

        Dim lstItems As New List(Of DrataVia.WFWorkflow.Objects.Interfaces.IWItemWorkflow)
        lstItems.AddRange(items)
        lstItems.AddRange(itemsFinished)

        Dim lst = From iw As DrataVia.WFWorkflow.Objects.Interfaces.IWItemWorkflow In lstItems
        ' The merged list is re-sorted by DataInicio ascending; OrderBy is stable, so items with
        ' equal dates keep active before finished.
        Dim lst2 = lst.OrderBy(Function(iw) iw.DataInicio)

        Return lst2.ToList
    End Function
    Public Function ListChildren(ItemWorkflowId As Integer, includeFinished As Boolean) As IEnumerable(Of DrataVia.WFWorkflow.Objects.Interfaces.IWItemWorkflow)
        Dim items As IEnumerable(Of DrataVia.WFWorkflow.Objects.ItemWorkflow)
        Dim itemsFinished As IEnumerable(Of DrataVia.WFWorkflow.Objects.ItemWorkflowFinalizado)

        ' An id of 0 returns an empty list without querying.
        If ItemWorkflowId = 0 Then Return New List(Of DrataVia.WFWorkflow.Objects.Interfaces.IWItemWorkflow)

        ' Children are items whose ItemOrigem equals ItemWorkflowId.
        Dim filter = DrataVia.DataMapper.Filter.CreateFilter(DrataVia.DataMapper.Expressions.CreateFilter("ItemOrigem", DrataVia.DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Equal, ItemWorkflowId))

        items = DrataVia.DataMapper.DBContext.ListItems(Of DrataVia.WFWorkflow.Objects.ItemWorkflow)(Nothing, filter)
        If Not includeFinished Then Return items

        itemsFinished = DrataVia.DataMapper.DBContext.ListItems(Of DrataVia.WFWorkflow.Objects.ItemWorkflowFinalizado)(Nothing, filter)
        ' As in List, one empty side returns the other directly.
        If itemsFinished Is Nothing OrElse itemsFinished.Count = 0 Then
            Return items
        ElseIf items Is Nothing OrElse items.Count = 0 Then
            Return itemsFinished
        Else
            Dim lstItems As New List(Of DrataVia.WFWorkflow.Objects.Interfaces.IWItemWorkflow)
            lstItems.AddRange(items)
            lstItems.AddRange(itemsFinished)
            ' Unlike List, the merged children are not re-sorted: active items come first, then
            ' finished.
            Return lstItems
        End If
    End Function
End Module
''' <summary>
''' Access to the finished-item store only.
''' </summary>
Public Module ItemWorkflowFinalizado
    Public Function GetInfo(itemId As Integer, Optional preloadProperties As List(Of String) = Nothing) As DrataVia.WFWorkflow.Objects.ItemWorkflowFinalizado
        Return DrataVia.DataMapper.DBContext.GetItem(Of DrataVia.WFWorkflow.Objects.ItemWorkflowFinalizado)(itemId, Nothing, preloadProperties)

    End Function
    Public Sub Delete(itemId As Integer)
        DrataVia.DataMapper.DBContext.DeleteItem(Of DrataVia.WFWorkflow.Objects.ItemWorkflowFinalizado)(itemId.ToString, String.Empty)
    End Sub

    ''' <summary>
    ''' Returns nothing; any Id set by AddItem is seen only through the ByRef argument.
    ''' </summary>
    Public Sub Create(ByRef itemInfo As DrataVia.WFWorkflow.Objects.ItemWorkflowFinalizado)
        DrataVia.DataMapper.DBContext.AddItem(Of DrataVia.WFWorkflow.Objects.ItemWorkflowFinalizado)(itemInfo)
    End Sub

    Public Sub Update(ItemInfo As DrataVia.WFWorkflow.Objects.ItemWorkflowFinalizado)
        DrataVia.DataMapper.DBContext.UpdateItem(Of DrataVia.WFWorkflow.Objects.ItemWorkflowFinalizado)(ItemInfo)
    End Sub

    ''' <summary>
    ''' Builds its filter with the same rules as ItemWorkflow.List but queries the finished store
    ''' only.
    ''' </summary>
    Public Function List(Optional processoId As Integer = 0, Optional dataLimite As Date? = Nothing, Optional itemStatus As String = Nothing, Optional itemOrigemId As Integer = 0) As IEnumerable(Of DrataVia.WFWorkflow.Objects.ItemWorkflowFinalizado)

        Dim sortList = DrataVia.DataMapper.Sort.CreateSortList("DataInicio", True)
        Dim filter As DrataVia.DataMapper.DMPAttributes.FilterItem = Nothing

        If processoId > 0 Then
            filter = DrataVia.DataMapper.Filter.CreateFilter(DrataVia.DataMapper.Expressions.CreateFilter("ProcessoOrigem", DrataVia.DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Equal, processoId))
        End If
        If dataLimite IsNot Nothing Then
            Dim _filter = DrataVia.DataMapper.Filter.CreateFilter(DrataVia.DataMapper.Expressions.CreateFilter("DataFim", DrataVia.DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.LessEqual, dataLimite))
            If filter Is Nothing Then
                filter = _filter
            Else
                filter.AndFilter.Add(_filter)
            End If
        End If
        If System.String.IsNullOrWhiteSpace(itemStatus) = False Then
            If filter Is Nothing Then
                filter = DrataVia.DataMapper.Filter.CreateFilter(DrataVia.DataMapper.Expressions.CreateFilter("Status", DrataVia.DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Equal, itemStatus))
            Else
                filter.AndFilter.Add(DrataVia.DataMapper.Filter.CreateFilter(DrataVia.DataMapper.Expressions.CreateFilter("Status", DrataVia.DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Equal, itemStatus)))
            End If
        End If
        If itemOrigemId > 0 Then
            If filter Is Nothing Then
                filter = DrataVia.DataMapper.Filter.CreateFilter(DrataVia.DataMapper.Expressions.CreateFilter("ItemOrigem", DrataVia.DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Equal, itemOrigemId))
            Else
                filter.AndFilter.Add(DrataVia.DataMapper.Filter.CreateFilter(DrataVia.DataMapper.Expressions.CreateFilter("ItemOrigem", DrataVia.DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Equal, itemOrigemId)))
            End If
        End If

        Return DrataVia.DataMapper.DBContext.ListItems(Of DrataVia.WFWorkflow.Objects.ItemWorkflowFinalizado)(sortList, filter)

    End Function

End Module
''' <summary>
''' Access to the active-item store only.
''' </summary>
Public Module ItemWorkflowAtivo
    Public Function GetInfo(itemId As Integer, Optional preloadProperties As List(Of String) = Nothing) As DrataVia.WFWorkflow.Objects.ItemWorkflow
        Return DrataVia.DataMapper.DBContext.GetItem(Of DrataVia.WFWorkflow.Objects.ItemWorkflow)(itemId, Nothing, preloadProperties)

    End Function
    Public Function FindInfo(propertyName As String, propertyValue As String, Optional preloadProperties As List(Of String) = Nothing) As DrataVia.WFWorkflow.Objects.ItemWorkflow
        Return DrataVia.DataMapper.DBContext.FindItem(Of DrataVia.WFWorkflow.Objects.ItemWorkflow)(propertyName, propertyValue, Nothing, preloadProperties, DrataVia.Library.CacheManagement.CacheType.AppCache)

    End Function
    Public Sub Delete(itemId As Integer)
        ' Stats are removed before the item; if DeleteStats throws, the item is not deleted.
        DrataVia.WFWorkflow.Domain.Analytics.AnalyticsManager.DeleteStats(itemId)
        DrataVia.DataMapper.DBContext.DeleteItem(Of DrataVia.WFWorkflow.Objects.ItemWorkflow)(itemId.ToString, String.Empty)
    End Sub


    Public Function Create(ByRef ItemInfo As DrataVia.WFWorkflow.Objects.ItemWorkflow) As Integer
        DrataVia.DataMapper.DBContext.AddItem(Of DrataVia.WFWorkflow.Objects.ItemWorkflow)(ItemInfo)
        ' Returns the Id that AddItem leaves on the ByRef argument.
        Return ItemInfo.Id

    End Function

    Public Sub Update(ByRef ItemInfo As DrataVia.WFWorkflow.Objects.ItemWorkflow)
        DrataVia.DataMapper.DBContext.UpdateItem(Of DrataVia.WFWorkflow.Objects.ItemWorkflow)(ItemInfo)
    End Sub

End Module
