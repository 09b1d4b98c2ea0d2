' Static data access for event items grouped by a content id, with error logging and a cached
' count. Only the count is cached, under an EVENTCOUNT_ key. Create, Delete and DeleteAll remove
' that key so that ListCount reloads it. List always queries DBContext with per-request caching
' and can keep only events that have not ended, and can page the result. Each public method
' catches any exception, raises an error event and returns a fallback value instead of throwing.
Imports DrataVia.DataMapper
Imports DrataVia.DataMapper.Expressions
Imports DrataVia.DataMapper.Sort
Imports DrataVia.ValdaRex.BaseModules.ValueObjects
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.DataMapper.DMPAttributes.Interfaces
Imports DrataVia.Library.CacheManagement
Imports DrataVia.Library.UrlReferrer
Imports DrataVia.Monitoring
Public Class Events

    Public Shared Function GetInfo(ByVal Id As Integer) As DrataVia.ValdaRex.BaseModules.ValueObjects.Events
        Try
            Dim eventInfo = DBContext.GetItem(Of DrataVia.ValdaRex.BaseModules.ValueObjects.Events)(Id, Nothing, Nothing, CacheType.PerRequest)
            Return eventInfo
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(EventTypes.ErrorEvent, "Management.Event.GetInfo", ex.ToString, EventCodes.BaseModules_Management, ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Like Classifieds.DeleteAll, the count cache is cleared here.
    ''' </summary>
    Public Shared Function DeleteAll(ByVal ContentId As Integer) As Boolean
        Try
            ' FilterDate False and MaximumRows 0 make List return every event for the content id,
            ' including ones that have already ended, so all of them get deleted.
            Dim contFilter As List(Of DrataVia.ValdaRex.BaseModules.ValueObjects.Events) = List(ContentId, FilterDate:=False, MaximumRows:=0, StartRowIndex:=0)
            ' An empty list gives an upper bound of -1, so nothing is deleted but the count key is
            ' still removed.
            For i As Short = 0 To CShort(contFilter.Count - 1)
                DBContext.DeleteItem(contFilter(i), Nothing, False)
            Next
            RemoveFromCache("EVENTCOUNT_" & ContentId)
            Return True
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(EventTypes.ErrorEvent, "Management.Event.DeleteAll", ex.ToString, EventCodes.BaseModules_Management, ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True even when no event has this id.
    ''' </summary>
    Public Shared Function [Delete](ByVal Id As Integer) As Boolean
        Try
            Dim eventInfo = DBContext.GetItem(Of DrataVia.ValdaRex.BaseModules.ValueObjects.Events)(Id, Nothing, Nothing, CacheType.PerRequest)
            If Not eventInfo Is Nothing Then
                DBContext.DeleteItem(Of DrataVia.ValdaRex.BaseModules.ValueObjects.Events)(eventInfo, Nothing, False)
                ' The ContentId of the loaded event picks the count key to remove.
                RemoveFromCache("EVENTCOUNT_" & eventInfo.ContentId)
            End If
            Return True
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(EventTypes.ErrorEvent, "Management.Event.Delete", ex.ToString, EventCodes.BaseModules_Management, ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the event's ContentId on success. On failure Nothing converts to 0 for the Integer
    ''' result.
    ''' </summary>
    Public Shared Function Create(ByRef ItemInfo As DrataVia.ValdaRex.BaseModules.ValueObjects.Events) As Integer
        Try
            DBContext.AddItem(ItemInfo, Nothing)
            ' A ContentId of 0 after AddItem is treated as a failed save and goes to the catch
            ' block.
            If ItemInfo.ContentId = 0 Then Throw New Exception("Error on saving event info")
            RemoveFromCache("EVENTCOUNT_" & ItemInfo.ContentId)
            Return ItemInfo.ContentId
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(EventTypes.ErrorEvent, "Management.Event.Add", ex.ToString, EventCodes.BaseModules_Management, ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Leaves the EVENTCOUNT_ key untouched; only Create, Delete and DeleteAll remove it. On
    ''' failure Nothing converts to False.
    ''' </summary>
    Public Shared Function Update(ByRef ItemInfo As DrataVia.ValdaRex.BaseModules.ValueObjects.Events) As Boolean
        Try
            DBContext.UpdateItem(ItemInfo, Nothing)
            Return True
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(EventTypes.ErrorEvent, "Management.Event.Update", ex.ToString, EventCodes.BaseModules_Management, ex)
            Return Nothing
        End Try
    End Function

    Public Shared Function ListCount(ByVal ContentId As Integer) As Integer
        Try
            Dim eventListCount As Integer = GetFromCache("EVENTCOUNT_" & ContentId)
            ' A count of 0 or less counts as a miss, so a content id with no events queries
            ' DBContext each time.
            If eventListCount > 0 Then Return eventListCount
            ' Counts every event for the content id regardless of EndDate, so it does not match a
            ' date-filtered List.
            eventListCount = DBContext.CountItems(Of DrataVia.ValdaRex.BaseModules.ValueObjects.Events)(Filter.CreateFilter(CreateFilter("ContentId", IListFilter.CompareType.Equals, ContentId, True)), True, CacheType.PerRequest)
            SaveToCache("EVENTCOUNT_" & ContentId, eventListCount)
            Return eventListCount
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(EventTypes.ErrorEvent, "Management.Event.ListCount", ex.ToString, EventCodes.BaseModules_Management, ex)
            Return Nothing
        End Try
    End Function

    Public Shared Function List(ByVal ContentId As Integer, Optional ByVal FilterDate As Boolean = False, Optional ByVal MaximumRows As Integer = 0, Optional ByVal StartRowIndex As Integer = 0) As IEnumerable(Of DrataVia.ValdaRex.BaseModules.ValueObjects.Events)
        Try
            Dim eventFilter = Filter.CreateFilter(CreateFilter("ContentId", IListFilter.CompareType.Equals, ContentId, True))
            ' Events are sorted on BeginDate before any date filter or paging is applied.
            Dim eventlist As IEnumerable(Of DrataVia.ValdaRex.BaseModules.ValueObjects.Events) = DBContext.ListItems(Of DrataVia.ValdaRex.BaseModules.ValueObjects.Events)(Sort.CreateSortList("BeginDate", False), eventFilter, Nothing, 0, 0, Nothing, True, CacheType.PerRequest)
            ' A Nothing result from DBContext becomes an empty list so the LINQ queries below
            ' always have a source.
            If eventlist Is Nothing Then eventlist = New List(Of DrataVia.ValdaRex.BaseModules.ValueObjects.Events)
            ' Without FilterDate, MaximumRows 0 returns the full list and any other value pages
            ' it.
            If Not FilterDate Then
                If MaximumRows = 0 Then
                    Return eventlist
                Else
                    Return (From obj In eventlist Select obj).Skip(StartRowIndex).Take(MaximumRows)
                End If
            Else
                If MaximumRows <> 0 Then
                    ' The date filter runs before paging, so the pages count only current events.
                    ' For example, if 3 of 10 events have ended, StartRowIndex 5 with MaximumRows
                    ' 5 yields the last two current events.
                    Return (From obj In eventlist Where obj.EndDate Is Nothing OrElse obj.EndDate >= Now Select obj).Skip(StartRowIndex).Take(MaximumRows)
                Else
                    ' An event with no EndDate is treated as still current. Otherwise EndDate is
                    ' compared with the local time at the moment the query is enumerated.
                    Return (From obj In eventlist Where obj.EndDate Is Nothing OrElse obj.EndDate >= Now Select obj)
                End If
            End If
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(EventTypes.ErrorEvent, "Management.Event.List", ex.ToString, EventCodes.BaseModules_Management, ex)
            Return New List(Of DrataVia.ValdaRex.BaseModules.ValueObjects.Events)
        End Try
    End Function

End Class
