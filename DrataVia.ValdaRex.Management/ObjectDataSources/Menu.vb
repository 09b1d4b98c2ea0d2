' Lists and counts menus owned by a portal that the current user may edit. Sorting happens in
' MenuConfig.List, but paging is done here over editable rows only. A page therefore fills with up
' to MaximumRows editable menus, and the count matches the rows GetItems pages through.
Imports DrataVia.AccessManagement
Imports DrataVia.DataMapper
Imports DrataVia.Objects

Namespace ObjectDataSources
Public Class Menu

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


        If sortColName = "" Then sortColName = "MenuAlias"

        ' The chosen column is the first key; MenuAlias is appended after it unless it already is
        ' that key.
        Dim sort As List(Of DMPAttributes.Interfaces.ISortCriteria) = DataMapper.Sort.CreateSortList(sortColName, sortDirection)

        If sortColName <> "MenuAlias" Then
            sort.Add(DataMapper.Sort.CreateSortCriteria("MenuAlias", True))
        End If

        Dim exp1 As DMPAttributes.Interfaces.IExpression
        exp1 = Expressions.CreateFilter("Owner", DMPAttributes.Interfaces.IListFilter.CompareType.Equals, PortalId, True)

        Dim filters As DMPAttributes.FilterItem
        filters = Filter.CreateFilter(exp1)

        ' Paging values of 0 are passed here, and paging is applied in the loop below instead.
        Dim data As IEnumerable(Of Objects.Menu) = DrataVia.Menu.Management.MenuConfig.List(sort, filters, 0, 0)

        Dim i As Integer
        Dim al As New ArrayList

        For Each m As Objects.Menu In data
            ' i counts editable rows only. A StartRowIndex of 10 therefore skips the first
            ' ten editable rows.
            If Security.IsInRoles(m.Editors) Then
                If i >= StartRowIndex Then al.Add(m)
                i += 1
            End If

            ' With StartRowIndex 10 and MaximumRows 5, editable rows 10 to 14 are kept and then
            ' the loop stops. A MaximumRows of 0 or less removes the cap.
            If MaximumRows > 0 AndAlso al.Count >= MaximumRows Then Exit For
        Next

        Return al

    End Function

    Public Function CountItems(PortalId As Integer) As Integer

        Dim exp1 As DMPAttributes.Interfaces.IExpression
        exp1 = Expressions.CreateFilter("Owner", DMPAttributes.Interfaces.IListFilter.CompareType.Equals, PortalId, True)

        Dim filters As DMPAttributes.FilterItem
        filters = Filter.CreateFilter(exp1)

        Dim data As IEnumerable(Of Objects.Menu) = DrataVia.Menu.Management.MenuConfig.List(Nothing, filters, 0, 0)

        Dim al As New ArrayList

        ' Applies the same IsInRoles test as GetItems, with no paging, so the total lines up with
        ' the pager.
        For Each m As Objects.Menu In data
            If Security.IsInRoles(m.Editors) Then
                al.Add(m)
            End If
        Next

        Return al.Count

    End Function

End Class
End Namespace
