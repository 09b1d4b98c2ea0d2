' Supplies paged, sorted lists of every Portal record and their total count for a data-bound grid,
' with no filtering. GetItems parses the grid's sort expression into criteria, using Name as the
' tie-breaker, and reads through DBContext. CountItems counts the unpaged list.
Imports DrataVia.DataMapper.Filter
Imports DrataVia.DataMapper.Sort
Imports DrataVia.DataMapper
Imports DrataVia.DataMapper.Expressions
Imports DrataVia.DataMapper.DMPAttributes.Interfaces
Imports DrataVia.DataMapper.DMPAttributes

Imports DrataVia.ValdaRex.ValueObjects

Namespace ObjectDataSources

    Public Class SubPortal

        ''' <summary>
        ''' "Portal.Name DESC" becomes a descending sort on Name. An empty column falls back to
        ''' Name. Any other column gets Name added as a secondary ascending sort.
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
                SortColumn = "Name"
            End If
            Dim sorts As List(Of ISortCriteria) = New List(Of ISortCriteria) From {Sort.CreateSortCriteria(SortColumn, Ascending)}
            If SortColumn <> "Name" Then
                sorts.Add(Sort.CreateSortCriteria("Name", True))
            End If

            Dim tempDataSource = DBContext.ListItems(Of ValueObjects.Portal)(sorts, Nothing, Nothing, MaximumRows, StartRowIndex)

            Return tempDataSource

        End Function

        Public Function CountItems() As Integer
            ' Passes no sort or filter and zero for both paging arguments, then counts the
            ' returned list.
            Return DBContext.ListItems(Of ValueObjects.Portal)(Nothing, Nothing, Nothing, 0, 0).Count()
        End Function    

    End Class

End Namespace
