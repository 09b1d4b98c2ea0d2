Imports DrataVia.DataMapper.DMPAttributes.Interfaces

Namespace Global.DrataVia.DataMapper.DMPAttributes

    ''' <summary>
    ''' A node of a list filter: Filter and every AndFilter must hold, or any one OrFilter.
    ''' DataMapper.Filter.CreateFilter makes one from an expression.
    ''' </summary>
    <Serializable>
    Public Class FilterItem
        Public ReadOnly Property Filter As IFilter
        Public ReadOnly Property AndFilter As New List(Of FilterItem)
        Public ReadOnly Property OrFilter As New List(Of FilterItem)

        Public Sub New(Filter As IFilter)
            _Filter = Filter
        End Sub
    End Class

End Namespace
