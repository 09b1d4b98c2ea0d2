' Wraps Formulario create, read, update, delete and list calls to DBContext. Most of them catch
' exceptions, report them through Events.Raise and return a fallback (Nothing, False or 0) instead
' of throwing. Single-item reads use CacheType.BothLevels and lists use CacheType.None. Delete and
' Update call DLFormulario.ClearCache with the form's Id and Apelido, so cached reads by either
' key are refreshed.
Imports DrataVia.DataMapper
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.DataMapper.DMPAttributes.Interfaces
Imports DrataVia.Library.CacheManagement
Imports DrataVia.Monitoring
Imports DrataVia.SelbeRa.Structs.ValueObjects

Public Class ORMForm

    Public Shared Function GetInfo(Id As Integer) As Formulario
        Try
            ' Any exception is logged and turned into Nothing.
            Return DBContext.GetItem(Of Formulario)(Id, Nothing, Nothing, CacheType.BothLevels)
        Catch ex As Exception
            Events.Raise(EventTypes.Error, "Management.ORMForm.GetInfo",
                         ex.ToString, EventCodes.ErrorManagement, ex)
            Return Nothing
        End Try

    End Function
    Public Shared Function GetInfobyAlias(formAlias As String) As Formulario
        Try
            ' Finds the form whose Apelido equals formAlias, using the same two-level cache as
            ' GetInfo.
            Return DBContext.FindItem(Of Formulario)(New Dictionary(Of String, String) From
            {{"Apelido", formAlias}},
Nothing, Nothing, CacheType.BothLevels)
        Catch ex As Exception
            Events.Raise(EventTypes.Error, "Management.ORMForm.GetInfo",
                         ex.ToString, EventCodes.ErrorManagement, ex)
            Return Nothing
        End Try

    End Function

    Public Shared Function Delete(Id As Integer) As Boolean
        Try
            ' The form is loaded first so its Id and Apelido are known for clearing the cache,
            ' which happens before the row is deleted.
            Dim formInfo As Formulario = DBContext.GetItem(Of Formulario)(Id, Nothing, Nothing, CacheType.BothLevels)
            If formInfo IsNot Nothing Then
                DLFormulario.ClearCache(formInfo.Id, formInfo.Apelido)
            End If
            If formInfo IsNot Nothing Then
                DBContext.DeleteItem(formInfo, Nothing, False)
            End If
            ' True is also returned when no form with this Id exists.
            Return True
        Catch ex As Exception
            Events.Raise(EventTypes.Error, "Management.ORMForm.Delete",
                         ex.ToString, EventCodes.ErrorManagement, ex)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Create a new Form Area
    ''' </summary>
    ''' <param name="ItemInfo">ValueObject with new form info</param>
    ''' <returns>If success, return the Id of new item. 0 means some error. </returns>
    Public Shared Function Create(ByRef ItemInfo As Formulario) As Integer
        Try
            DBContext.AddItem(ItemInfo, Nothing)
            ' AddItem is expected to fill in ItemInfo.Id. An Id still 0 is turned into an
            ' exception so it is logged like other failures.
            If ItemInfo.Id = 0 Then
                Throw New Exception("Error on saving form info")
            End If
            Return ItemInfo.Id
        Catch ex As Exception
            Events.Raise(EventTypes.Error, "Management.ORMForm.Add",
                         ex.ToString, EventCodes.ErrorManagement, ex)
            ' Nothing converts to 0 for an Integer result, which is the failure value the summary
            ' describes.
            Return Nothing
        End Try
    End Function
    Public Shared Function Update(ByRef ItemInfo As Formulario) As Boolean
        Try
            DBContext.UpdateItem(ItemInfo, Nothing)
            If ItemInfo IsNot Nothing Then
                ' The cache is cleared after the update so later GetInfo calls reload the changed
                ' record.
                DLFormulario.ClearCache(ItemInfo.Id, ItemInfo.Apelido)
            End If

            Return True
        Catch ex As Exception
            Events.Raise(EventTypes.Error, "Management.ORMForm.Update",
                         ex.ToString, EventCodes.ErrorManagement, ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds AreaId = areaId AND (Titulo LIKE %name% OR Apelido LIKE %name%), sorted by Titulo.
    ''' For example, formName "pedido" becomes the pattern "%pedido%" for both fields.
    ''' </summary>
    Public Shared Function List(areaId As Integer, formName As String) As IEnumerable(Of Formulario)
        Dim sortCriteria As New List(Of ISortCriteria)
        sortCriteria.Add(Sort.CreateSortCriteria("Titulo", True))
        Dim formFilter As FilterItem = Filter.CreateFilter(Expressions.CreateFilter("AreaId", IListFilter.CompareType.Equal, areaId, True))
        If Not String.IsNullOrWhiteSpace(formName) Then

            Dim nameFilter As FilterItem = Filter.CreateFilter(Expressions.CreateFilter("Titulo", IListFilter.CompareType.Like, String.Format("%{0}%", formName), True))
            ' The Apelido condition goes into nameFilter's OrFilter, so a match on either field is
            ' enough.
            nameFilter.OrFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("Apelido", IListFilter.CompareType.Like, String.Format("%{0}%", formName), True)))

            formFilter.AndFilter.Add(nameFilter)
        End If

        ' CacheType.None means each call reads the data store and does not reuse cached lists.
        Return DBContext.ListItems(Of DrataVia.SelbeRa.Structs.ValueObjects.Formulario)(sortCriteria, formFilter, Nothing, 0, 0, Nothing, True, CacheType.None)
    End Function
    ''' <summary>
    ''' Returns every form, unfiltered, sorted by Titulo.
    ''' </summary>
    Public Shared Function List() As IEnumerable(Of DrataVia.SelbeRa.Structs.ValueObjects.Formulario)
        Dim sortCriteria As New List(Of ISortCriteria)
        sortCriteria.Add(Sort.CreateSortCriteria("Titulo", True))

        Return DBContext.ListItems(Of DrataVia.SelbeRa.Structs.ValueObjects.Formulario)(sortCriteria, Nothing, Nothing, 0, 0, Nothing, True, CacheType.None)
    End Function

End Class
