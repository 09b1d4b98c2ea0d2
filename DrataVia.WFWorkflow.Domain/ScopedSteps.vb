' Lists the scoped-step records of one process by building an equality filter on ProcessId and
' querying them through the data mapper context.
Imports DrataVia.DataMapper
Imports DrataVia.DataMapper.DMPAttributes.Interfaces
Imports DrataVia.Library.CacheManagement

Public Module ScopedSteps
    Public Function List(ByVal processId As Integer) As IEnumerable(Of Objects.ScopedSteps)
        Dim filter = DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateFilter("ProcessId", IListFilter.CompareType.Equals, processId, True))
        ' Passes CacheType.None, so this query asks for no caching.
        Return DataMapper.DBContext.ListItems(Of Objects.ScopedSteps)(Nothing, filter, Nothing, 0, 0, Nothing, True, CacheType.None)
    End Function
End Module
