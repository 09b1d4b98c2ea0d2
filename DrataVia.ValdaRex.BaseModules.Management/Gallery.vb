' Manages gallery records through DBContext with the server-static cache. A gallery's folder path
' is built from its area's path plus the gallery's own folder name. Delete removes both the record
' and that folder. GetInfo, ListAll and List log errors as monitoring events and return Nothing or
' an empty list; Create, Update and Delete let exceptions through.
Imports System.Collections.Generic
Imports System.Web
Imports DrataVia.Monitoring
Imports DrataVia.DataMapper
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.ValdaRex.ValueObjects
Imports DrataVia.Library.CacheManagement
Imports Newtonsoft.Json
Imports DrataVia.ValdaRex.Management
Imports DrataVia.Library
Imports FilterOperators = DrataVia.DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType

Public Class Gallery

    Public Shared Function GetPath(parGallery As ValueObjects.Gallery) As String
        Return GetPath(parGallery.AreaId, parGallery.Path)
    End Function

    Public Shared Function GetPath(AreaId As Integer, GalleryPath As String) As String

        ' Collapses the doubled slash that appears when the area path already ends in "/". For
        ' example, "/a/" and "fotos" give "/a//fotos/", which becomes "/a/fotos/".
        Return (ValdaRex.Management.Area.GetPath(AreaId) & "/" & GalleryPath & "/").Replace("//", "/")

    End Function

    Public Shared Function GetInfo(Id As Integer, Optional FullLoad As Boolean = False) As ValueObjects.Gallery
        Try

            Dim additionalPropsGallery As List(Of String) = Nothing
            ' With FullLoad set, "Items(0).Title" is passed as an extra property to load.
            ' Otherwise Nothing is passed and only the default properties come back.
            If FullLoad Then
                additionalPropsGallery = New List(Of String)
                additionalPropsGallery.Add("Items(0).Title")
            End If

            Return DBContext.GetItem(Of ValueObjects.Gallery)(Id, Nothing, additionalPropsGallery, CacheType.StaticServer)

        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(EventTypes.Error, "Gallery.Management.GetInfo", ex.ToString(), EventCodes.ExceptionError, ex)
            Return Nothing
        End Try
    End Function

    Public Shared Sub Create(ByRef Galeria As ValueObjects.Gallery)
        DBContext.AddItem(Galeria)
    End Sub

    Public Shared Sub Delete(Id As Integer)

        ' Nothing converts to False here, so the gallery is read without the full load.
        Dim itemInfo As ValueObjects.Gallery = GetInfo(Id, Nothing)
        If itemInfo IsNot Nothing Then
            DBContext.DeleteItem(itemInfo)
            ' The folder is removed only when Path has text. A blank Path would make GetPath
            ' return the area's own folder, and that folder would be deleted. MapPath needs a
            ' current HTTP context.
            If Not String.IsNullOrWhiteSpace(itemInfo.Path) Then
                Folders.Delete(HttpContext.Current.Server.MapPath(GetPath(itemInfo)))
            End If
        End If

    End Sub

    Public Shared Sub Update(ByRef GaleriaInfo As ValueObjects.Gallery)
        DBContext.UpdateItem(GaleriaInfo)
    End Sub

    Public Shared Function ListAll(areaId As Integer) As IEnumerable(Of ValueObjects.Gallery)
        Try

            Dim sortItems As List(Of Interfaces.ISortCriteria) = Sort.CreateSortList("Description")

            Dim itemFilter As FilterItem = Nothing
            ' For an areaId above 1, galleries of area 1 are listed together with that area, e.g.
            ' areaId 5 gives "1;5". An areaId of 1 or less applies no filter and lists every
            ' gallery.
            If areaId > 1 Then
                itemFilter = Filter.CreateFilter(
                    Expressions.CreateInFilter("AreaId", String.Format("1;{0}", areaId), ";")
                    )
            End If

            Return DBContext.ListItems(Of ValueObjects.Gallery)(sortItems, itemFilter, Nothing, 0, 0, Nothing, True, CacheType.StaticServer)

        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(EventTypes.Error, "Gallery.Management.List", ex.ToString(), EventCodes.ExceptionError, ex)
            Return New List(Of ValueObjects.Gallery)
        End Try
    End Function

    Public Shared Function List(areaId As Integer,
                                Optional searchTerm As String = Nothing,
                                Optional sortField As String = Nothing,
                                Optional ascending As Boolean = True) As IEnumerable(Of ValueObjects.Gallery)
        Try

            If String.IsNullOrWhiteSpace(sortField) Then
                sortField = "Description"
            End If

            ' OBTEM OS CRITÉRIOS DE ORDENAÇÃO
            Dim sortItems As List(Of Interfaces.ISortCriteria) = Sort.CreateSortList(sortField, ascending)
            ' Description is added as a secondary sort when it is not already the primary one, so
            ' ties in the chosen field come out in a stable order.
            If sortField <> "Description" Then
                sortItems.Add(Sort.CreateSortCriteria("Description"))
            End If

            ' Unlike ListAll, only the given area is matched and area 1 is not added.
            Dim itemFilter As FilterItem = Filter.CreateFilter(
                Expressions.CreateFilter("AreaId", FilterOperators.Equal, areaId)
                )
            ' The term is wrapped in % for a substring Like match. A whitespace-only term still
            ' passes this check and is applied.
            If Not String.IsNullOrEmpty(searchTerm) Then
                itemFilter.AndFilter.Add(
                Filter.CreateFilter(Expressions.CreateFilter("Description", FilterOperators.Like, String.Format("%{0}%", searchTerm)))
                )
            End If
            Return DBContext.ListItems(Of ValueObjects.Gallery)(sortItems, itemFilter, Nothing, 0, 0, Nothing, True, CacheType.StaticServer)

        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(EventTypes.Error, "Gallery.Management.List", ex.ToString(), EventCodes.ExceptionError, ex)
            Return New List(Of ValueObjects.Gallery)
        End Try
    End Function
End Class
