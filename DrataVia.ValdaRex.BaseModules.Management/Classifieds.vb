' Static data access for classified items grouped by a content id, wrapping DBContext calls with
' error logging and a shared cache. List and ListCount read through two cache keys per content id,
' one for the full sorted list and one for its count. Create, Update, Delete and DeleteAll clear
' both keys through ClearCache once they have written, so the next read goes back to DBContext.
' Each public method catches any exception, raises an error event and returns a fallback (Nothing,
' False, 0 or an empty list) instead of throwing.
Imports DrataVia.DataMapper
Imports DrataVia.DataMapper.Expressions
Imports DrataVia.DataMapper.Sort
Imports DrataVia.ValdaRex.BaseModules.ValueObjects
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.DataMapper.DMPAttributes.Interfaces
Imports DrataVia.Library.CacheManagement
Imports DrataVia.Library.UrlReferrer
Imports DrataVia.Monitoring
Public Class Classifieds

    Public Shared Function GetInfo(ByVal Id As Integer) As DrataVia.ValdaRex.BaseModules.ValueObjects.Classifieds
        Try
            ' The item comes from DBContext with per-request caching; the shared CLSSLIST cache is
            ' not consulted here.
            Dim oclassInfo = DBContext.GetItem(Of DrataVia.ValdaRex.BaseModules.ValueObjects.Classifieds)(Id, Nothing, Nothing, CacheType.PerRequest)
            Return oclassInfo
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(EventTypes.ErrorEvent, "Management.Classifieds.GetInfo", ex.ToString, EventCodes.BaseModules_Management, ex)
            Return Nothing
        End Try
    End Function

    Public Shared Function DeleteAll(ByVal ContentId As Integer) As Boolean
        Try
            ' Passing 0 for MaximumRows makes List return the whole cached or loaded list without
            ' paging, so every item for the content id is deleted.
            Dim classColl = Classifieds.List(ContentId, 0, 0)
            ' On an empty list Count - 1 is -1, so the loop body never runs, but the cache is
            ' still cleared and True is returned.
            For i As Short = 0 To CShort(classColl.Count - 1)
                DBContext.DeleteItem(classColl(i), Nothing, False)
            Next
            ClearCache(ContentId)
            Return True
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(EventTypes.ErrorEvent, "Management.Classifieds.DeleteAll", ex.ToString, EventCodes.BaseModules_Management, ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True even when no item has this id, because a missing item simply skips the delete.
    ''' </summary>
    Public Shared Function [Delete](ByVal Id As Integer) As Boolean
        Try
            ' The item is loaded first so that its ContentId is known for clearing the cache.
            Dim classInfo = DBContext.GetItem(Of DrataVia.ValdaRex.BaseModules.ValueObjects.Classifieds)(Id, Nothing, Nothing, CacheType.PerRequest)
            If Not classInfo Is Nothing Then
                DBContext.DeleteItem(Of DrataVia.ValdaRex.BaseModules.ValueObjects.Classifieds)(classInfo, Nothing, False) 'delete needs object
                ClearCache(classInfo.ContentId)    'we need to clear cache for this content Id 
            End If
            Return True
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(EventTypes.ErrorEvent, "Management.Classifieds.Delete", ex.ToString, EventCodes.BaseModules_Management, ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' On success this returns the item's ContentId, not the new item's own id; on failure Nothing
    ''' converts to 0 for the Integer result.
    ''' </summary>
    Public Shared Function Create(ByRef ItemInfo As DrataVia.ValdaRex.BaseModules.ValueObjects.Classifieds) As Integer
        Try
            DBContext.AddItem(ItemInfo, Nothing)
            ' A ContentId of 0 after AddItem is treated as a failed save and sent to the catch
            ' block.
            If ItemInfo.ContentId = 0 Then Throw New Exception("Error on saving classifieds info")
            ClearCache(ItemInfo.ContentId)
            Return ItemInfo.ContentId
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(EventTypes.ErrorEvent, "Management.Classifieds.Add", ex.ToString, EventCodes.BaseModules_Management, ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' On failure Nothing converts to False for the Boolean result.
    ''' </summary>
    Public Shared Function Update(ByRef ItemInfo As DrataVia.ValdaRex.BaseModules.ValueObjects.Classifieds) As Boolean
        Try
            DBContext.UpdateItem(ItemInfo, Nothing)
            ClearCache(ItemInfo.ContentId)
            Return True
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(EventTypes.ErrorEvent, "Management.Classifieds.Update", ex.ToString, EventCodes.BaseModules_Management, ex)
            Return Nothing
        End Try
    End Function

    Public Shared Function ListCount(ByVal ContentId As Integer) As Integer
        Try
            ' The key must match the one cleared in ClearCache. A value of 0 or less counts as a
            ' miss, so a content id with no classifieds queries DBContext on every call.
            Dim clssListCount As Integer = GetFromCache("CLSSCOUNT_" & ContentId)
            If clssListCount > 0 Then Return clssListCount
            clssListCount = DBContext.CountItems(Of DrataVia.ValdaRex.BaseModules.ValueObjects.Classifieds)(Filter.CreateFilter(CreateFilter("ContentId", IListFilter.CompareType.Equals, ContentId, True)), True, CacheType.PerRequest)
            SaveToCache("CLSSCOUNT_" & ContentId, clssListCount)
            Return clssListCount
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(EventTypes.ErrorEvent, "Management.Classifieds.ListCount", ex.ToString, EventCodes.BaseModules_Management, ex)
            Return Nothing
        End Try
    End Function

    Public Shared Function List(ByVal ContentId As Integer, ByVal MaximumRows As Integer, ByVal StartRowIndex As Integer) As IEnumerable(Of DrataVia.ValdaRex.BaseModules.ValueObjects.Classifieds)
        Try
            ' The key has no underscore, unlike the count key, and must match the one cleared in
            ' ClearCache.
            Dim classList As IEnumerable(Of DrataVia.ValdaRex.BaseModules.ValueObjects.Classifieds) = GetFromCache("CLSSLIST" & ContentId)
            If classList Is Nothing Then
                Dim classFilter = Filter.CreateFilter(CreateFilter("ContentId", IListFilter.CompareType.Equals, ContentId, True))
                classList = DBContext.ListItems(Of DrataVia.ValdaRex.BaseModules.ValueObjects.Classifieds)(Sort.CreateSortList("PublishDate", False), classFilter, Nothing, 0, 0, Nothing, True, CacheType.PerRequest)
                ' A Nothing result is replaced by an empty list so the cached value is never
                ' Nothing and later calls skip the database.
                If classList Is Nothing Then classList = New List(Of DrataVia.ValdaRex.BaseModules.ValueObjects.Classifieds)
                SaveToCache("CLSSLIST" & ContentId, classList)
            End If
            ' Paging runs after the cache lookup, so every page request for a content id shares
            ' the one cached full list.
            Dim classlist1 As IEnumerable(Of DrataVia.ValdaRex.BaseModules.ValueObjects.Classifieds)
            If MaximumRows = 0 Then
                classlist1 = classList
            Else
                ' For example, StartRowIndex 10 with MaximumRows 5 skips the first ten items and
                ' returns list positions 10 to 14.
                classlist1 = (From obj In classList Select obj).Skip(StartRowIndex).Take(MaximumRows)
            End If
            Return classlist1
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(EventTypes.ErrorEvent, "Management.Classifieds.List", ex.ToString, EventCodes.BaseModules_Management, ex)
            Return New List(Of DrataVia.ValdaRex.BaseModules.ValueObjects.Classifieds)
        End Try
    End Function

    ''' <summary>
    ''' Both keys must be removed together so that List and ListCount stay consistent with each
    ''' other after a write.
    ''' </summary>
    Private Shared Sub ClearCache(ByVal ContentId As Integer)
        RemoveFromCache("CLSSLIST" & ContentId)
        RemoveFromCache("CLSSCOUNT_" & ContentId)
    End Sub

End Class
