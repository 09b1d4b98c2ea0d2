' Static data access for poll entities, poll answers and PollContent rows, all through
' DataMapper.DBContext. The nested Reference class handles the PollContent rows, which link a poll
' to a content item by ContentId. Every method catches any exception, raises a Warning event
' tagged with a method label and returns a neutral value: Nothing, False, 0 or an empty list.
' Callers therefore detect failure from the return value, not from an exception.
Imports DrataVia.DataMapper
Imports DrataVia.ValdaRex.BaseModules.ValueObjects
Imports DrataVia.Monitoring

Public Class Poll
    Public Shared Function GetInfo(ByVal Id As Integer) As ValueObjects.Poll
        Try
            ' Whatever GetItem returns for an unknown Id is passed through unchanged.
            Dim itemInfo As ValueObjects.Poll = DataMapper.DBContext.GetItem(Of ValueObjects.Poll)(Id)
            Return itemInfo
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(EventTypes.Warning, "Management.Poll.GetInfo", ex.ToString, EventCodes.ValdaRexError, ex)
            Return Nothing
        End Try
    End Function

    Public Shared Function GetInfobyContentId(ByVal Id As Integer) As ValueObjects.Poll
        Try
            ' Id here is the PollContent key, not the poll's own Id. The poll is reached through
            ' that row's Poll property, and a missing row gives Nothing.
            Dim Info = DBContext.GetItem(Of PollContent)(Id)
            If Info Is Nothing Then Return Nothing
            Return Info.Poll
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(EventTypes.Warning, "Management.Poll.GetInfobyContentId", ex.ToString, EventCodes.ValdaRexError, ex)
            Return Nothing
        End Try
    End Function

    Public Shared Function Delete(ByVal Id As Integer) As Boolean
        Try
            ' Loads the entity by key and passes it straight to DeleteItem. An exception from
            ' either call yields False.
            DataMapper.DBContext.DeleteItem(Of ValueObjects.Poll)(DataMapper.DBContext.GetItem(Of ValueObjects.Poll)(Id))
            Return True
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(EventTypes.Warning, "Management.Poll.Delete", ex.ToString, EventCodes.ValdaRexError, ex)
            Return False
        End Try
    End Function

    Public Shared Function DeleteAnswer(ByVal Id As Integer) As Boolean
        Try
            ' Same load-then-delete pattern, applied to a single answer row.
            DataMapper.DBContext.DeleteItem(Of ValueObjects.PollAnswer)(DataMapper.DBContext.GetItem(Of ValueObjects.PollAnswer)(Id))
            Return True
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(EventTypes.Warning, "Management.Poll.DeleteAnswer", ex.ToString, EventCodes.ValdaRexError, ex)
            Return False
        End Try
    End Function

    Public Shared Function Create(ByRef ItemInfo As ValueObjects.Poll) As Integer
        Try
            ' AddItem is expected to fill in ItemInfo.Id, which is visible to the caller through
            ' ByRef. An Id still 0 afterwards is thrown into the catch.
            DBContext.AddItem(Of ValueObjects.Poll)(ItemInfo)
            If ItemInfo.Id = 0 Then Throw New Exception("Error on saving poll info")
            Return ItemInfo.Id
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(EventTypes.Warning, "Management.Poll.Add", ex.ToString, EventCodes.ValdaRexError, ex)
            ' Nothing in an Integer function returns 0, so callers test for 0 to detect failure.
            ' This event is labelled "Add", not "Create".
            Return Nothing
        End Try
    End Function

    Public Shared Function Update(ByRef ItemInfo As ValueObjects.Poll) As Boolean
        Try
            DataMapper.DBContext.UpdateItem(Of ValueObjects.Poll)(ItemInfo)
            ' True only means UpdateItem threw no exception.
            Return True
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(EventTypes.Warning, "Management.Poll.Update", ex.ToString, EventCodes.ValdaRexError, ex)
            Return False
        End Try
    End Function

    Public Shared Function List(ByVal AreaId As Integer) As IEnumerable(Of ValueObjects.Poll)
        Try
            ' Sorts by Question first and then by Id, with different direction flags on the two
            ' criteria.
            Dim sortList = Sort.CreateSortList("Question", True)
            sortList.Add(Sort.CreateSortCriteria("Id", False))
            ' Only polls whose AreaId equals the argument are listed.
            Dim listFilter As DMPAttributes.FilterItem = Filter.CreateFilter(Expressions.CreateFilter("AreaId", DMPAttributes.Interfaces.IListFilter.CompareType.Equals, AreaId))
            Dim ItemList = DBContext.ListItems(Of ValueObjects.Poll)(sortList, listFilter)
            ' A Nothing result is replaced with an empty list, so callers can always enumerate the
            ' return value.
            If ItemList Is Nothing Then
                ItemList = New List(Of ValueObjects.Poll)
            End If
            Return ItemList
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(EventTypes.Warning, "Management.Poll.List", ex.ToString, EventCodes.ValdaRexError, ex)
            Return New List(Of ValueObjects.Poll)
        End Try
    End Function
    ''' <summary>
    ''' CRUD for PollContent rows, keyed by ContentId.
    ''' </summary>
    Public Class Reference
        Public Shared Function GetInfo(ByVal Id As Integer) As PollContent
            Try
                Dim Info As PollContent = DataMapper.DBContext.GetItem(Of PollContent)(Id)
                Return Info
            Catch ex As Exception
                DrataVia.Monitoring.Events.Raise(EventTypes.Warning, "Management.Poll.Reference.GetInfo", ex.ToString, EventCodes.ValdaRexError, ex)
                Return Nothing
            End Try
        End Function

        Public Shared Function Delete(ByVal Id As Integer) As Boolean
            Try
                Dim ItemToDelete As PollContent = DataMapper.DBContext.GetItem(Of PollContent)(Id)
                ' An Id with no stored row counts as success, so the method returns True without
                ' deleting anything.
                If ItemToDelete IsNot Nothing Then
                    DataMapper.DBContext.DeleteItem(Of PollContent)(ItemToDelete)
                End If
                Return True
            Catch ex As Exception
                DrataVia.Monitoring.Events.Raise(EventTypes.Warning, "Management.Poll.Reference.Delete", ex.ToString, EventCodes.ValdaRexError, ex)
                Return False
            End Try
        End Function

        Public Shared Function Create(ByRef ItemInfo As PollContent) As Integer
            Try
                DBContext.AddItem(Of PollContent)(ItemInfo)
                ' The key is ContentId. If it is still 0 after AddItem, the catch returns 0.
                If ItemInfo.ContentId = 0 Then Throw New Exception("Error on saving poll reference info")
                Return ItemInfo.ContentId
            Catch ex As Exception
                DrataVia.Monitoring.Events.Raise(EventTypes.Warning, "Management.Poll.Reference.Create", ex.ToString, EventCodes.ValdaRexError, ex)
                Return Nothing
            End Try
        End Function

        Public Shared Function Update(ByRef ItemInfo As PollContent) As Boolean
            Try
                ' Like Poll.Update, True only means no exception was thrown.
                DataMapper.DBContext.UpdateItem(Of PollContent)(ItemInfo)
                Return True
            Catch ex As Exception
                DrataVia.Monitoring.Events.Raise(EventTypes.Warning, "Management.Poll.Reference.Update", ex.ToString, EventCodes.ValdaRexError, ex)
                Return False
            End Try
        End Function
    End Class
End Class
