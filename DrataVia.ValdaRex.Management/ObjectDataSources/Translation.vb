' Supplies paged, sorted menu translations and their total for a data-bound grid through
' MenuTranslation.List, with no filter. The sort expression is parsed into a column and a
' direction. NameKey is the default column and the tie-breaker.
Imports DrataVia.DataMapper.Filter
Imports DrataVia.DataMapper.Sort
Imports DrataVia.Menu.Management
Imports DrataVia.DataMapper.DMPAttributes.Interfaces

Namespace ObjectDataSources

    Public Class Translation

        ''' <summary>
        ''' A second word equal to DESC makes the sort descending. Anything else, or no second word,
        ''' keeps it ascending. Text up to the last dot is dropped first.
        ''' </summary>
        Public Function GetItems(ByVal Column As String, ByVal MaximumRows As Integer, ByVal StartRowIndex As Integer) As System.Collections.IList

            Dim SortColumn As String
            Dim Ascending As Boolean = True
            If Column.LastIndexOf(".") <> -1 Then
                Column = Column.Substring(Column.LastIndexOf(".") + 1)
            End If
            If Column.LastIndexOf(" ") <> -1 Then
                Dim parts() As String = Column.Split(" "c)
                SortColumn = parts(0)
                If parts(1) = "DESC" Then
                    Ascending = False
                End If
            Else
                SortColumn = Column
            End If
            If SortColumn = "" Then
                SortColumn = "NameKey"
            End If
            Dim sorts As List(Of ISortCriteria) = DataMapper.Sort.CreateSortList(SortColumn, Ascending)
            If SortColumn <> "NameKey" Then
                sorts.Add(DataMapper.Sort.CreateSortCriteria("NameKey", True))
            End If

            Dim tempDataSource = MenuTranslation.List(sorts, Nothing, MaximumRows, StartRowIndex)

            Return tempDataSource

        End Function

        Public Function CountItems() As Integer
            ' Counts the list returned with no sorts, no filter and zero for both paging
            ' arguments.
            Return MenuTranslation.List(Nothing, Nothing, 0, 0).Count()
        End Function
    End Class

End Namespace
