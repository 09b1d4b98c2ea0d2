' Turns a grid's sort expression and paging values into a DataMapper query for the Area records of
' one portal. It also counts that same filtered set so a pager can size itself.
Imports DrataVia.DataMapper
Imports DrataVia.ValdaRex.ValueObjects

Namespace ObjectDataSources
Public Class Area

    Public Function GetItems(Column As String, MaximumRows As Integer, StartRowIndex As Integer, PortalId As Integer) As IList

        Dim sortDirection As Boolean = True
        Dim sortColName As String

        ' Column must not be Nothing. Everything up to the last dot is dropped, so "Area.Name
        ' DESC" becomes "Name DESC", which gives column Name in descending order. Only the exact
        ' upper-case word DESC flips the direction.
        If Column.LastIndexOf(".") <> -1 Then Column = Column.Substring(Column.LastIndexOf(".") + 1)

        If Column.LastIndexOf(" ") <> -1 Then

            Dim args() As String = Column.Split(" "c)
            sortColName = args(0)
            If args(1) = "DESC" Then sortDirection = False
        Else
            sortColName = Column
        End If

        ' An empty sort expression falls back to Name ascending.
        If sortColName = "" Then sortColName = "Name"

        Dim sort As New List(Of DMPAttributes.Interfaces.ISortCriteria)
        sort.Add(DataMapper.Sort.CreateSortCriteria(sortColName, sortDirection))


        Dim exp1 As DMPAttributes.Interfaces.IExpression
        exp1 = Expressions.CreateFilter("Portal.Id", DMPAttributes.Interfaces.IListFilter.CompareType.Equals, PortalId, True)

        Dim filters As DMPAttributes.FilterItem
        filters = Filter.CreateFilter(exp1)

        ' Name is added as a second, ascending key so that rows tying on another column come back
        ' in a fixed order.
        If sortColName <> "Name" Then
            sort.Add(DataMapper.Sort.CreateSortCriteria("Name", True))
        End If

        Return DBContext.ListItems(Of ValueObjects.Area)(sort, filters, Nothing, MaximumRows, StartRowIndex)

    End Function

    Public Function CountItems(PortalId As Integer) As Integer

        Dim exp1 As DMPAttributes.Interfaces.IExpression
        exp1 = Expressions.CreateFilter("Portal.Id", DMPAttributes.Interfaces.IListFilter.CompareType.Equals, PortalId, True)

        Dim filters As DMPAttributes.FilterItem
        filters = Filter.CreateFilter(exp1)

        Return DBContext.ListItems(Of ValueObjects.Area)(Nothing, filters, Nothing).Count


    End Function

End Class
End Namespace
