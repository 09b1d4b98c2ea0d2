' Thin static wrappers over DBContext for divider items belonging to a content id. No call catches
' exceptions and nothing is cached beyond DBContext's per-request caching, so errors reach the
' caller.
Imports DrataVia.DataMapper
Imports DrataVia.DataMapper.Expressions
Imports DrataVia.DataMapper.Sort
Imports DrataVia.ValdaRex.BaseModules.ValueObjects
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.DataMapper.DMPAttributes.Interfaces
Imports DrataVia.Library.CacheManagement

Public Class Divider

#Region " Public Methods "

    Public Shared Function GetInfo(ByVal id As Integer) As DrataVia.ValdaRex.BaseModules.ValueObjects.Divider
        Return DBContext.GetItem(Of DrataVia.ValdaRex.BaseModules.ValueObjects.Divider)(id, Nothing, Nothing, CacheType.PerRequest)
    End Function

    Public Shared Sub Delete(ByVal id As Integer)
        ' Deletes by id directly, without loading the item first.
        DBContext.DeleteItem(Of DrataVia.ValdaRex.BaseModules.ValueObjects.Divider)(id, String.Empty, False)
    End Sub

    Public Shared Sub Create(ByRef dividerInfo As DrataVia.ValdaRex.BaseModules.ValueObjects.Divider)
        DBContext.AddItem(dividerInfo, Nothing)
    End Sub

    Public Shared Sub Update(ByRef dividerInfo As DrataVia.ValdaRex.BaseModules.ValueObjects.Divider)
        DBContext.UpdateItem(dividerInfo, Nothing)
    End Sub

    Public Shared Sub DeleteAll(ByVal contentId As Integer)
        ' Deletes each item returned by List one at a time. An empty list deletes nothing.
        For Each info In List(contentId)
            DBContext.DeleteItem(info, Nothing, False)
        Next
    End Sub

    Public Shared Function List(ByVal contentId As Integer) As IEnumerable(Of DrataVia.ValdaRex.BaseModules.ValueObjects.Divider)
        Dim dividerFilter = Filter.CreateFilter(CreateFilter("ContentId", IListFilter.CompareType.Equals, contentId, True))
        ' The list is ordered by the Order field, filtered on an exact ContentId match, with no
        ' paging.
        Return DBContext.ListItems(Of DrataVia.ValdaRex.BaseModules.ValueObjects.Divider)(Sort.CreateSortList("Order", True), dividerFilter, Nothing, 0, 0, Nothing, True, CacheType.PerRequest)
    End Function

#End Region

End Class
