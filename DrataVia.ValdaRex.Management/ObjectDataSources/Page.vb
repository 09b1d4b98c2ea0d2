' Supplies paged, sorted lists of portal pages and matching counts for a data-bound grid, reading
' PortalPage records through DBContext. GetItems turns the grid's sort expression into sort
' criteria and builds a filter. CountItems builds the same filter and counts every match without
' sorting. The two filters must change together, or the pager's total will disagree with the rows
' it shows.
Imports DrataVia.DataMapper.Filter
Imports DrataVia.DataMapper.Sort
Imports DrataVia.DataMapper
Imports DrataVia.DataMapper.Expressions
Imports DrataVia.DataMapper.DMPAttributes.Interfaces
Imports DrataVia.DataMapper.DMPAttributes

Imports DrataVia.ValdaRex.ValueObjects

Namespace ObjectDataSources

    Public Class Page

        ''' <summary>
        ''' Column is the grid's sort expression. Everything up to its last dot is dropped, and a
        ''' second word equal to DESC makes the sort descending. So "Page.Alias DESC" sorts by Alias
        ''' descending, while "Alias" or "Alias ASC" sorts ascending. An empty column falls back to
        ''' Title.
        ''' </summary>
        Public Function GetItems(ByVal Column As String, ByVal MaximumRows As Integer, ByVal StartRowIndex As Integer, ByVal AreaId As Integer, ByVal Status As Integer, ByVal PageAlias As String) As System.Collections.IList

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
            ' The status text column is sorted through its integer counterpart and matched without
            ' regard to case.
            If SortColumn.ToLower() = "statusstr" Then SortColumn = "StatusInt"
            If SortColumn = "" Then
                SortColumn = "Title"
            End If
            Dim sorts As List(Of ISortCriteria) = New List(Of ISortCriteria) From {Sort.CreateSortCriteria(SortColumn, Ascending)}
            ' Title is added as an ascending tie-breaker so rows with equal sort values keep a
            ' steady order across pages. It is skipped when Title is already the primary sort.
            If SortColumn <> "Title" Then
                sorts.Add(Sort.CreateSortCriteria("Title", True))
            End If

            Dim f As FilterItem

            f = Filter.CreateFilter(Expressions.CreateFilter("SystemPage", IListFilter.CompareType.Equal, False))
            ' A Status other than Active or Inactive adds no Published condition, so published and
            ' unpublished pages are both listed.
            If Status = Constants.PageStatus.Active Then
                f.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("Published", IListFilter.CompareType.Equal, True)))
            ElseIf Status = Constants.PageStatus.Inactive Then
                f.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("Published", IListFilter.CompareType.Equal, False)))
            End If
            ' This is a prefix match: an alias of "news" becomes the pattern "news%". An empty
            ' alias adds no condition.
            If PageAlias <> "" Then
                f.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("Alias", IListFilter.CompareType.Like, PageAlias & "%")))
            End If

            f.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("Area.Id", IListFilter.CompareType.Equal, AreaId)))

            Return DBContext.ListItems(Of ValueObjects.PortalPage)(sorts, f, Nothing, MaximumRows, StartRowIndex)

        End Function

        ''' <summary>
        ''' The filter must stay identical to the one in GetItems so the count matches the listed
        ''' rows. Status is typed as the enum here but as Integer in GetItems.
        ''' </summary>
        Public Function CountItems(ByVal AreaId As Integer, ByVal Status As Constants.PageStatus, ByVal PageAlias As String) As Integer
            Dim f As FilterItem

            f = Filter.CreateFilter(Expressions.CreateFilter("SystemPage", IListFilter.CompareType.Equal, False))
            If Status = Constants.PageStatus.Active Then
                f.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("Published", IListFilter.CompareType.Equal, True)))
            ElseIf Status = Constants.PageStatus.Inactive Then
                f.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("Published", IListFilter.CompareType.Equal, False)))
            End If
            If PageAlias <> "" Then
                f.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("Alias", IListFilter.CompareType.Like, PageAlias & "%")))
            End If

            f.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("Area.Id", IListFilter.CompareType.Equal, AreaId)))

            ' Passes no sorts and zero for both paging arguments, then counts the list that comes
            ' back.
            Return DrataVia.DataMapper.DBContext.ListItems(Of ValueObjects.PortalPage)(Nothing, f, Nothing, 0, 0).Count()

        End Function

    End Class

End Namespace
