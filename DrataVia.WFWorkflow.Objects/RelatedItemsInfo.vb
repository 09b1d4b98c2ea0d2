' Describes an item referenced by an import through its mapping type and value, with a name and a
' new value that the two-argument constructor sets empty.
Imports DrataVia.WFWorkflow.Objects.Constantes.Importacao

<Serializable()>
Public Class RelatedItemsInfo
    Public ItemType As TipoMapeamento

    Public ItemValue As String
    Public ItemName As String
    Public NewValue As String

    Public Sub New(itType As TipoMapeamento, itValue As String)
        ItemType = itType
        ItemValue = itValue
        ItemName = String.Empty
        NewValue = String.Empty
    End Sub

    Public Sub New()

    End Sub

    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        ' A subclass instance can also match. ItemName and NewValue are ignored, so two entries
        ' with the same type and value are equal.
        If Not TypeOf obj Is RelatedItemsInfo Then Return False
        If ItemType = CType(obj, RelatedItemsInfo).ItemType AndAlso
           ItemValue = CType(obj, RelatedItemsInfo).ItemValue Then
            Return True
        Else
            Return False
        End If
    End Function

    'Garante que na utilização de HashTables o próprio HashTable compare os valores do Hash
    Public Overrides Function GetHashCode() As Integer
        ' Hashes the same two fields that Equals compares, so equal instances land in the same
        ' bucket.
        Return String.Format("{0}_{1}", ItemType, ItemValue).GetHashCode
    End Function

End Class
