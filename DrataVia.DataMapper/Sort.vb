''' <summary>
''' Builds sort criteria from a property name, either alone or as a one-item list, and returns
''' Nothing for blank or whitespace names. Each criterion keeps the raw name and passes it through
''' Adapter.NHibernateProxy.GetPropertyName on every read of PropertyName.
''' </summary>
<System.Serializable> Public Module Sort
    Public Function CreateSortCriteria(PropertyName As String, Optional Ascending As Boolean = True) As DMPAttributes.Interfaces.ISortCriteria
        If String.IsNullOrWhiteSpace(PropertyName) Then Return Nothing
        Return New SortCriteria(PropertyName, Ascending)
    End Function

    ''' <summary>
    ''' A blank name gives Nothing rather than an empty list, so callers that append further
    ''' criteria need a null check.
    ''' </summary>
    Public Function CreateSortList(PropertyName As String, Optional Ascending As Boolean = True) As List(Of DMPAttributes.Interfaces.ISortCriteria)
        If String.IsNullOrWhiteSpace(PropertyName) Then Return Nothing
        Dim Ret As New List(Of DMPAttributes.Interfaces.ISortCriteria)
        Ret.Add(New SortCriteria(PropertyName, Ascending))
        Return Ret
    End Function

    <System.Serializable>
    Public Class SortCriteria
        Implements DMPAttributes.Interfaces.ISortCriteria
        Private _PropertyName As String
        Public ReadOnly Property Ascending As Boolean Implements DMPAttributes.Interfaces.ISortCriteria.Ascending
        Public ReadOnly Property PropertyName As String Implements DMPAttributes.Interfaces.ISortCriteria.PropertyName
            Get
                Return Adapter.NHibernateProxy.GetPropertyName(_PropertyName)
            End Get
        End Property
        Public Sub New(PropertyName As String, Ascending As Boolean)
            ' Sets the ReadOnly auto-property through its implicit backing field _Ascending.
            Me._Ascending = Ascending
            Me._PropertyName = PropertyName
        End Sub
    End Class
End Module
