' Pages and counts all Container records for a grid. It parses the sort expression the same way as
' the other data sources here and applies no filter.
Imports DrataVia.DataMapper
Imports DrataVia.ValdaRex.ValueObjects

Namespace ObjectDataSources
Public Class Container

    Public Function GetItems(Column As String, MaximumRows As Integer, StartRowIndex As Integer) As IList

        Dim sortDirection As Boolean = True
        Dim sortColName As String

        ' "Container.Title DESC" is reduced to "Title DESC", giving Title descending; any second
        ' word other than DESC leaves the order ascending.
        If Column.LastIndexOf(".") <> -1 Then Column = Column.Substring(Column.LastIndexOf(".") + 1)

        If Column.LastIndexOf(" ") <> -1 Then

            Dim args() As String = Column.Split(" "c)
            sortColName = args(0)
            If args(1) = "DESC" Then sortDirection = False
        Else
            sortColName = Column
        End If

        ' An empty expression sorts by Title.
        If sortColName = "" Then sortColName = "Title"

        Dim sort As New List(Of DMPAttributes.Interfaces.ISortCriteria)
        sort.Add(DataMapper.Sort.CreateSortCriteria(sortColName, sortDirection))
        ' Title breaks ties in ascending order when another column is chosen.
        If sortColName <> "Title" Then
            sort.Add(DataMapper.Sort.CreateSortCriteria("Title", True))
        End If

        Return DBContext.ListItems(Of ValueObjects.Container)(sort, Nothing, Nothing, MaximumRows, StartRowIndex)

    End Function

    Public Function CountItems() As Integer

        Return DBContext.ListItems(Of ValueObjects.Container)(Nothing, Nothing, Nothing).Count

    End Function

End Class
End Namespace
