' Lists header/footer records owned by a portal, keeping only those whose Editors roles include
' the current user, and counts them the same way. Sorting and paging go to the database, while the
' role check runs afterwards in memory over what came back.
Imports DrataVia.DataMapper
Imports DrataVia.ValdaRex.ValueObjects

Namespace ObjectDataSources
Public Class HeaderFooter

    Public Function GetItems(Column As String, MaximumRows As Integer, StartRowIndex As Integer, PortalId As Integer) As IList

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

        ' An empty sort expression sorts by Alias; any other column gets Alias as an ascending
        ' tie-breaker.
        If sortColName = "" Then sortColName = "Alias"

        Dim sort As New List(Of DMPAttributes.Interfaces.ISortCriteria)
        sort.Add(DataMapper.Sort.CreateSortCriteria(sortColName, sortDirection))
        If sortColName <> "Alias" Then
            sort.Add(DataMapper.Sort.CreateSortCriteria("Alias", True))
        End If


        Dim exp1 As DMPAttributes.Interfaces.IExpression
        ' The portal is matched against the Owner column here, not a Portal.Id path.
        exp1 = Expressions.CreateFilter("Owner", DMPAttributes.Interfaces.IListFilter.CompareType.Equals, PortalId, True)

        Dim filters As DMPAttributes.FilterItem
        filters = Filter.CreateFilter(exp1)

        ' The database applies MaximumRows and StartRowIndex before the role check, so a page can
        ' hold fewer than MaximumRows rows when some are dropped.
        Dim data As IEnumerable(Of ValueObjects.HeaderFooter) = DBContext.ListItems(Of ValueObjects.HeaderFooter)(sort, filters, Nothing, MaximumRows, StartRowIndex)

        Dim i As Short
        Dim al As New ArrayList

        For i = 0 To data.Count - 1
            If AccessManagement.Security.IsInRoles(data(i).Editors) Then
                al.Add(data(i))
            End If
        Next
        Return al

    End Function

    Public Function CountItems(PortalId As Integer) As Integer

        Dim exp1 As DMPAttributes.Interfaces.IExpression
        exp1 = Expressions.CreateFilter("Owner", DMPAttributes.Interfaces.IListFilter.CompareType.Equals, PortalId, True)

        Dim filters As DMPAttributes.FilterItem
        filters = Filter.CreateFilter(exp1)

        Dim data As IEnumerable(Of ValueObjects.HeaderFooter) = DBContext.ListItems(Of ValueObjects.HeaderFooter)(Nothing, filters, Nothing)


        Dim i As Short
        Dim al As New ArrayList

        ' Only rows the user can edit are counted, using the same IsInRoles test as GetItems over
        ' the whole unpaged set.
        For i = 0 To data.Count - 1
            If AccessManagement.Security.IsInRoles(data(i).Editors) Then
                al.Add(data(i))
            End If
        Next
        Return al.Count

    End Function

End Class
End Namespace
