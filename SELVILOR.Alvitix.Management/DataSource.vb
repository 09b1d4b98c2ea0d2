' Shared wrappers over the DrataVia data mapper for DataSource records: fetch by id, add, update,
' delete, list by form, and read a stored procedure's parameters. Every read here passes
' CacheType.None, asking the mapper not to cache. When the typed option is set, each item is
' passed through TypeConverter.GetTypedObj before it is returned.
Imports SELVILOR.Alvitix.Objects
Imports DrataVia.DataAccess.Controls
Imports DrataVia.DataMapper
Imports DrataVia.DataMapper.DBContext
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.DataMapper.DMPAttributes.Interfaces
Imports DrataVia.Library.CacheManagement

Public Class DataSource

    Shared Function GetInfo(id As Integer, Optional typed As Boolean = False) As Objects.DataSource
        ' With typed False the record is returned as the mapper builds it; otherwise the same
        ' record goes through GetTypedObj.
        If typed = False Then Return DBContext.GetItem(Of Objects.DataSource)(id, Nothing, Nothing, CacheType.None)

        Return TypeConverter.GetTypedObj(DBContext.GetItem(Of Objects.DataSource)(id, Nothing, Nothing, CacheType.None))
    End Function

    Shared Sub Delete(id As Integer)
        DBContext.DeleteItem(Of Objects.DataSource)(id, String.Empty, False)
    End Sub

    Shared Sub Create(itemInfo As Objects.DataSource)
        DBContext.AddItem(Of Objects.DataSource)(itemInfo, Nothing)
    End Sub
    Shared Sub Update(itemInfo As Objects.DataSource)
        UpdateItem(Of Objects.DataSource)(itemInfo, Nothing)
    End Sub


    Shared Function GetProcedureParams(connectionAlias As String, procedureName As String) As IEnumerable(Of Objects.DataSource.Parameter)
        Dim procedureParams As List(Of ProcedureParams) =
            DrataVia.DataAccess.DAContext.GetProcedureParams(connectionAlias, procedureName)

        Dim l As New List(Of Objects.DataSource.Parameter)

        ' When no parameters come back the result is an empty list, not Nothing.
        If Not procedureParams Is Nothing Then
            For index As Integer = 0 To procedureParams.Count - 1
                l.Add(New Objects.DataSource.Parameter With
                      {.Name = procedureParams(index).ParamName,
                       .Type = procedureParams(index).ParamType.ToString})
            Next
        End If

        Return l
    End Function

    Public Shared Function List(formId As Integer, Optional typedList As Boolean = True, Optional sortField As String = Nothing,
                                Optional ascending As Boolean = True) _
                                As IEnumerable(Of Objects.DataSource)

        Dim listFilter As FilterItem = Filter.CreateFilter(
            Expressions.CreateFilter(
                "FormId", IListFilter.CompareType.Equals, formId, True))

        ' A blank sortField falls back to Title.
        If (String.IsNullOrWhiteSpace(sortField)) Then sortField = "Title"
        Dim sortCriterias As List(Of ISortCriteria) = Sort.CreateSortList(sortField, ascending)
        ' Title is added as an ascending tie-breaker; e.g. sortField "Code" with ascending False
        ' sorts by Code descending, then Title ascending.
        If sortField <> "Title" Then sortCriterias.Add(Sort.CreateSortCriteria("Title", True))

        Dim gList As IEnumerable(Of Objects.DataSource) = ListItems(Of Objects.DataSource)(sortCriterias, listFilter, Nothing, 0, 0, Nothing, True, CacheType.None)
        ' typedList defaults to True, so callers get converted items unless they pass False.
        If Not typedList Then Return gList

        Dim items As New List(Of Objects.DataSource)
        For index As Integer = 0 To gList.Count - 1
            items.Add(TypeConverter.GetTypedObj(gList(index)))
        Next
        Return items
    End Function

End Class
