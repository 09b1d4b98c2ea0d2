' Pages and counts PortalModule records for a grid, with no filter. The sort expression is parsed
' as in the other sources, keeping the part after the last dot and reading a trailing DESC.
Imports DrataVia.DataMapper
Imports DrataVia.ValdaRex.ValueObjects

Namespace ObjectDataSources
Public Class [Module]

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

        ' An empty expression sorts by Name; any other column gets Name ascending as a tie-breaker
        ' so equal values keep a fixed order.
        If sortColName = "" Then sortColName = "Name"

        Dim sort As New List(Of DMPAttributes.Interfaces.ISortCriteria)
        sort.Add(DataMapper.Sort.CreateSortCriteria(sortColName, sortDirection))
        If sortColName <> "Name" Then sort.Add(DataMapper.Sort.CreateSortCriteria("Name", True))

        Return DBContext.ListItems(Of PortalModule)(sort, Nothing, Nothing, MaximumRows, StartRowIndex)

    End Function

    Public Function CountItems() As Integer

        Return DBContext.ListItems(Of PortalModule)(Nothing, Nothing, Nothing).Count

    End Function

End Class
End Namespace
