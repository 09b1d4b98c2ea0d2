' Describes one field of a schema, with child fields nested in Properties so a schema forms a
' tree. Two fields count as equal when their names match case-insensitively under invariant
' culture, whatever their types or options.
Imports System.Collections.Generic
Imports DrataVia.WFWorkflow.Objects.Schema

Namespace Schema
    Public Class SchemaProperty
        Public Property Title As String
        Public Property Name As String
        Public Property Type As SchemaPropertyType
        Public Property EnumerableType As SchemaPropertyType
        Public Property IsRequired As Boolean
        Public Property IsSensibleData As Boolean
        Public Property Options As IDictionary(Of String, Object) = New Dictionary(Of String, Object)()
        Public Property Properties As IList(Of SchemaProperty) = New List(Of SchemaProperty)()

        Public Overrides Function Equals(obj As Object) As Boolean
            ' A non-SchemaProperty argument gives Nothing from TryCast and is never equal.
            If TryCast(obj, SchemaProperty) IsNot Nothing AndAlso String.Equals(DirectCast(obj, SchemaProperty).Name, Name, StringComparison.InvariantCultureIgnoreCase) Then
                Return True
            Else
                Return False
            End If
        End Function

        Public Overrides Function GetHashCode() As Integer
            ' Uses the same case-insensitive comparer as Equals, so "Total" and "TOTAL" hash
            ' alike. A Nothing name hashes to 0, which matches two unnamed properties being equal.
            Return If(Name Is Nothing, 0, StringComparer.InvariantCultureIgnoreCase.GetHashCode(Name))
        End Function
    End Class
End Namespace
