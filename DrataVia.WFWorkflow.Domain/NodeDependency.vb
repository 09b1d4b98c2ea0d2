' Lists the NodeDependency records whose DependentNodeId equals the given node id. It builds a
' single equality filter and passes it to DBContext.ListItems with no sort order.
Imports DrataVia.DataMapper
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.DataMapper.DMPAttributes.Interfaces

Imports DrataVia.Library.CacheManagement
Imports DrataVia.WFWorkflow.Objects


Public Module NodeDependency
    Public Function List(nodeId As Integer) As IEnumerable(Of Objects.NodeDependency)
        Dim filtro = Filter.CreateFilter(
            Expressions.CreateFilter("DependentNodeId",
                DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Equals, nodeId))
        Return DBContext.ListItems(Of Objects.NodeDependency)(Nothing, filtro)
    End Function
End Module
