' Handles gallery images through DBContext with the server-static cache. List returns the items of
' one gallery with a fixed tie-break order and can keep only the files whose extension is in a
' given list. Delete resolves the image file from its gallery's folder, then removes both the file
' and the record.
Imports System.Collections.Generic
Imports System.Linq
Imports DrataVia.Monitoring
Imports DrataVia.DataMapper
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.ValdaRex.ValueObjects
Imports DrataVia.Library.CacheManagement
Imports DrataVia.ValdaRex.Management
Imports DrataVia.Library
Imports FilterOperators = DrataVia.DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType

Public Class GalleryItem

    Public Shared Function GetInfo(Id As Integer) As ValueObjects.GalleryItem
        Return DBContext.GetItem(Of ValueObjects.GalleryItem)(Id, Nothing, Nothing, CacheType.StaticServer)
    End Function

    Public Shared Sub Create(ByRef ImagemInfo As ValueObjects.GalleryItem)
        DBContext.AddItem(ImagemInfo)
    End Sub

    Public Shared Sub Delete(Id As Integer)
        ' An Id of 0 is ignored without a lookup.
        If Id = 0 Then Exit Sub

        Dim itemInfo As ValueObjects.GalleryItem = GetInfo(Id)
        If itemInfo IsNot Nothing Then
            ' The file path is the gallery's virtual folder from Gallery.GetPath plus the file
            ' name, so the item's Gallery must be loaded.
            Dim strPath As String = Gallery.GetPath(itemInfo.Gallery) & itemInfo.FileName
            Library.Files.DeleteFile(strPath)
            DBContext.DeleteItem(Of ValueObjects.GalleryItem)(CStr(Id), String.Empty)
        End If
    End Sub

    Public Shared Sub Update(ByRef ImagemInfo As ValueObjects.GalleryItem)
        DBContext.UpdateItem(ImagemInfo)
    End Sub

    Public Shared Function List(galleryId As Integer, Optional extentions As String = Nothing, Optional sortField As String = Nothing, Optional ascending As Boolean = True) As IEnumerable(Of ValueObjects.GalleryItem)
        Try

            If String.IsNullOrWhiteSpace(sortField) Then
                sortField = "Order"
            End If

            ' Order and then Id are appended as tie-breakers, skipping any field that is already
            ' the primary sort, so the item order is deterministic.
            Dim sortItems As List(Of Interfaces.ISortCriteria) = Sort.CreateSortList(sortField, ascending)
            If sortField <> "Order" Then
                sortItems.Add(Sort.CreateSortCriteria("Order"))
            End If
            If sortField <> "Id" Then
                sortItems.Add(Sort.CreateSortCriteria("Id"))
            End If

            Dim sourceItens = DBContext.ListItems(Of ValueObjects.GalleryItem)(sortItems, Filter.CreateFilter(
                                                                                    Expressions.CreateFilter("Gallery.Id", FilterOperators.Equal, galleryId)
                                                                                    ), Nothing, 0, 0, Nothing, True, CacheType.StaticServer)

            If String.IsNullOrWhiteSpace(extentions) Then
                Return sourceItens
            End If

            ' Accepts forms such as "*.jpg;.PNG;gif", which normalise to jpg, png and gif. Empty
            ' segments are dropped.
            Dim filterExtentions As New List(Of String)
            filterExtentions.AddRange(extentions.Split(";"c))
            filterExtentions = filterExtentions _
                .Where(Function(e) (Not String.IsNullOrWhiteSpace(e))) _
                .Select(Function(e) e.Replace("*", String.Empty).Replace(".", String.Empty).ToLower()) _
                .ToList()

            ' The extension is the text after the last dot, matched in lower case: "Photo.JPG"
            ' gives "jpg". A name with no dot is compared whole, because LastIndexOf returns -1.
            ' This filtering runs in memory after the query.
            Dim filteredItens = sourceItens _
                .Where(Function(g) filterExtentions.Contains(g.FileName.ToLower().Substring(g.FileName.LastIndexOf(".") + 1))) _
                .Select(Function(g) g) _
                .ToList()

            Return filteredItens
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(EventTypes.Error, "Gallery.Management.List", ex.ToString(), EventCodes.ExceptionError, ex)
            Return New List(Of ValueObjects.GalleryItem)
        End Try
    End Function


End Class
