' Serves Modulo rows to a paged, sortable grid data source. GetItems parses the sort expression,
' then passes column, direction, row count and start index to the domain layer's List. CountItems
' passes False to ListCount, as List does with its second argument.
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Domain
Namespace ObjectDataSources
Public Class Modulo

    Public Function GetItems(ByVal Column As String, ByVal MaximumRows As Integer, ByVal StartRowIndex As Integer) As IEnumerable(Of DrataVia.WFWorkflow.Objects.Modulo)

        Dim Colecao As IEnumerable(Of DrataVia.WFWorkflow.Objects.Modulo)

        Dim Ordenar_Por As String
        Dim Ordenacao_Crescente As Boolean = True

        ' For example, "Modulo.Titulo DESC" yields column Titulo in descending order. An empty
        ' expression falls back to Titulo.
        If Column.LastIndexOf(".") <> -1 Then Column = Column.Substring(Column.LastIndexOf(".") + 1)

        If (Column.LastIndexOf(" ") <> -1) Then
            Dim ColSort() As String = Column.Split(" "c)
            Ordenar_Por = ColSort(0)
            If (ColSort(1) = "DESC") Then Ordenacao_Crescente = False
        Else
            Ordenar_Por = Column
        End If

        If Ordenar_Por = "" Then
            Ordenar_Por = "Titulo"
        End If

        Colecao = Domain.Modulo.List(Nothing, False, Ordenar_Por, Ordenacao_Crescente, MaximumRows, StartRowIndex)

        Return Colecao

    End Function

    Public Function CountItems() As Integer
        Return Domain.Modulo.ListCount(False)
    End Function
End Class
End Namespace
