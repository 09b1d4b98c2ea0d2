''' <summary>
''' Stores restriction records for workflow items through DBContext. Create keeps at most one record
''' per combination of Item.Id, AcaoTipoInt, AcaoId and SubProcessId by deleting any existing
''' matches before adding the new one. GetInfo, Delete and Update pass straight through to
''' DBContext.
''' </summary>
Public Module ItemRestricao

    Public Function GetInfo(itemId As Integer) As DrataVia.WFWorkflow.Objects.ItemRestricao
        ' GetItem is called with the id alone.
        Return DrataVia.DataMapper.DBContext.GetItem(Of DrataVia.WFWorkflow.Objects.ItemRestricao)(itemId)

    End Function
    Public Sub Delete(itemId As Integer)
        DrataVia.DataMapper.DBContext.DeleteItem(Of DrataVia.WFWorkflow.Objects.ItemRestricao)(itemId.ToString, String.Empty)
    End Sub

    Public Function Create(ByRef ItemInfo As DrataVia.WFWorkflow.Objects.ItemRestricao) As Integer
        Dim filtro As DrataVia.DataMapper.DMPAttributes.FilterItem
        Dim lst As IEnumerable(Of DrataVia.WFWorkflow.Objects.ItemRestricao)
        ' ItemInfo.Item must be set, since its Id is read here and would throw on Nothing.
        filtro = DrataVia.DataMapper.Filter.CreateFilter(DrataVia.DataMapper.Expressions.CreateFilter("Item.Id", DrataVia.DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Equal, ItemInfo.Item.Id))
        filtro.AndFilter.Add(DrataVia.DataMapper.Filter.CreateFilter(DrataVia.DataMapper.Expressions.CreateFilter("AcaoTipoInt", DrataVia.DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Equal, ItemInfo.AcaoTipoInt)))
        filtro.AndFilter.Add(DrataVia.DataMapper.Filter.CreateFilter(DrataVia.DataMapper.Expressions.CreateFilter("AcaoId", DrataVia.DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Equal, ItemInfo.AcaoId)))
        filtro.AndFilter.Add(DrataVia.DataMapper.Filter.CreateFilter(DrataVia.DataMapper.Expressions.CreateFilter("SubProcessId", DrataVia.DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Equal, ItemInfo.SubProcessId)))

        ' The candidate list is fetched through the application cache.
        lst = DrataVia.DataMapper.DBContext.ListItems(Of DrataVia.WFWorkflow.Objects.ItemRestricao)(Nothing, filtro, Nothing, 0, 0, Nothing, True, DrataVia.Library.CacheManagement.CacheType.AppCache)
        If lst IsNot Nothing Then
            For Each restricao In lst
                ' The four fields are checked again in memory, so only records equal to ItemInfo
                ' on all four are deleted, whatever the fetched list holds.
                If restricao.Item.Id = ItemInfo.Item.Id _
                    AndAlso restricao.AcaoTipoInt = ItemInfo.AcaoTipoInt _
                    AndAlso restricao.AcaoId = ItemInfo.AcaoId _
                    AndAlso restricao.SubProcessId = ItemInfo.SubProcessId Then
                    DrataVia.DataMapper.DBContext.DeleteItem(Of DrataVia.WFWorkflow.Objects.ItemRestricao)(restricao)
                End If
            Next
        End If
        ' The insert runs after all matching deletions, and the Id set on ItemInfo by AddItem is
        ' returned.
        DrataVia.DataMapper.DBContext.AddItem(Of DrataVia.WFWorkflow.Objects.ItemRestricao)(ItemInfo)
        Return ItemInfo.Id
    End Function

    Public Sub Update(ItemInfo As DrataVia.WFWorkflow.Objects.ItemRestricao)
        DrataVia.DataMapper.DBContext.UpdateItem(Of DrataVia.WFWorkflow.Objects.ItemRestricao)(ItemInfo)
    End Sub


End Module
