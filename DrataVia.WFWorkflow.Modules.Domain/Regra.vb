' Passes Regra records to DBContext to read, list, insert, update and delete them, and keeps no
' state of its own. List returns the rules of one activity, sorted by ConditionOrder.
Imports DrataVia.DataMapper
Imports DrataVia.WFWorkflow.Modules.Objects
Imports DrataVia.Library.CacheManagement
Public Module Regra

    Public Function GetInfo(itemId As Integer) As Objects.Regra
        Return DBContext.GetItem(Of Objects.Regra)(itemId, Nothing, Nothing, CacheType.Nothing)
    End Function

    Public Sub Delete(itemId As Integer)
        DBContext.DeleteItem(Of Objects.Regra)(itemId.ToString(), String.Empty, False)
    End Sub

    ''' <summary>
    ''' The filter matches AtividadeId exactly. Unlike GetInfo, which uses CacheType.Nothing, this
    ''' uses CacheType.Default.
    ''' </summary>
    Public Function List(atividadeId As Integer) As IEnumerable(Of Objects.Regra)
        Return DBContext.ListItems(Of Objects.Regra)(Sort.CreateSortList("ConditionOrder", True), Filter.CreateFilter(DrataVia.DataMapper.Expressions.CreateFilter("AtividadeId", DMPAttributes.Interfaces.IListFilter.CompareType.Equals, atividadeId, True)), Nothing, 0, 0, Nothing, True, CacheType.Default)
    End Function

    Public Function Create(ByRef itemInfo As Objects.Regra) As Integer
        DBContext.AddItem(Of Objects.Regra)(itemInfo, Nothing)
        ' Returns AtividadeSaidaId, not AtividadeId, read from itemInfo after AddItem runs.
        Return itemInfo.AtividadeSaidaId
    End Function

    Public Sub Update(ItemInfo As Objects.Regra)
        DBContext.UpdateItem(Of Objects.Regra)(ItemInfo, Nothing)
    End Sub

End Module
