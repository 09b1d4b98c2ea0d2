' Serves EtapaSla rows to a paged, sortable grid data source. GetItems parses a sort expression,
' loads the full list from the domain layer, then sorts and pages it in memory. CountItems returns
' the total row count.
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Domain
Namespace ObjectDataSources
Public Class EtapaSla

    Public Function GetItems(ByVal Column As String, ByVal MaximumRows As Integer, ByVal StartRowIndex As Integer) As IEnumerable(Of DrataVia.WFWorkflow.Objects.EtapaSla)

        Dim Colecao As IEnumerable(Of DrataVia.WFWorkflow.Objects.EtapaSla)

        Dim Ordenar_Por As String
        Dim Ordenacao_Crescente As Boolean = True

        ' Keeps only the text after the last dot, so "Item.Nome DESC" becomes "Nome DESC". A
        ' Nothing Column throws here.
        If Column.LastIndexOf(".") <> -1 Then Column = Column.Substring(Column.LastIndexOf(".") + 1)

        If (Column.LastIndexOf(" ") <> -1) Then
            Dim ColSort() As String = Column.Split(" "c)
            Ordenar_Por = ColSort(0)
            If (ColSort(1) = "DESC") Then Ordenacao_Crescente = False
        Else
            Ordenar_Por = Column
        End If

        If Ordenar_Por = "" Then
            Ordenar_Por = "Nome"
        End If

        Colecao = Domain.EtapaSla.List()

        ' A name with no matching public property leaves the list in its loaded order instead of
        ' failing.
        Dim Propriedade As System.Reflection.PropertyInfo = GetType(DrataVia.WFWorkflow.Objects.EtapaSla).GetProperty(Ordenar_Por)
        If Propriedade IsNot Nothing Then
            If Ordenacao_Crescente Then
                Colecao = Colecao.OrderBy(Function(Item) Propriedade.GetValue(Item, Nothing))
            Else
                Colecao = Colecao.OrderByDescending(Function(Item) Propriedade.GetValue(Item, Nothing))
            End If
        End If

        ' Zero or a negative MaximumRows returns every row.
        If MaximumRows > 0 Then Colecao = Colecao.Skip(StartRowIndex).Take(MaximumRows)

        Return Colecao

    End Function

    Public Function CountItems() As Integer
        Return Domain.EtapaSla.ListCount()
    End Function
End Class
End Namespace
