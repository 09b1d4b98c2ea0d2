' Pages and counts locations through LocationManager. The grid's sort expression is turned into
' DataMapper sort criteria, with Name as both the default column and the tie-breaker.
Imports DrataVia.AccessManagement
Imports DrataVia.DataMapper
Imports DrataVia.Objects

Namespace ObjectDataSources
Public Class Location

    Public Function GetItems(Column As String, MaximumRows As Integer, StartRowIndex As Integer) As IList

        Dim sortDirection As Boolean = True
        Dim sortColName As String

        If Column.LastIndexOf(".") <> -1 Then Column = Column.Substring(Column.LastIndexOf(".") + 1)

        If Column.LastIndexOf(" ") <> -1 Then

            Dim args() As String = Column.Split(" "c)
            sortColName = args(0)
            If args(1) = "DESC" Then sortDirection = False
        Else
            sortColName = Column
        End If

        ' A column that is empty or only whitespace, such as a lone tab, falls back to Name.
        If String.IsNullOrWhiteSpace(sortColName) Then sortColName = "Name"

        Dim sort As New List(Of DMPAttributes.Interfaces.ISortCriteria)
        sort.Add(DataMapper.Sort.CreateSortCriteria(sortColName, sortDirection))
        If sortColName <> "Name" Then
            sort.Add(DataMapper.Sort.CreateSortCriteria("Name", True))
        End If

        Return LocationManager.ListLocations(sort, Nothing, MaximumRows, StartRowIndex)

    End Function

    Public Function CountItems() As Integer

        ' Passes no sort or filter and 0 for both paging values, then counts whatever comes back.
        Dim locations As IEnumerable(Of Objects.Location) = LocationManager.ListLocations(Nothing, Nothing, 0, 0)

        ' A Nothing result counts as zero rows.
        If locations Is Nothing Then
            Return 0
        Else
            Return locations.Count
        End If

    End Function

End Class
End Namespace
