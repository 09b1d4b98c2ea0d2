' Static data-access wrappers for feedback records and feedback info records, passing each call to
' DBContext with site-level caching. Each method catches any exception, raises a management error
' event through Monitoring tagged with the method name, and returns a fallback value (Nothing,
' False, 0 or an empty list) instead of rethrowing. DeleteAll relies on List to find the records
' for a content id, then deletes them one at a time.
Imports DrataVia.DataMapper
Imports DrataVia.DataMapper.Expressions
Imports DrataVia.Library.CacheManagement
Imports DrataVia.Monitoring
Imports DrataVia.ValdaRex.BaseModules.ValueObjects

Public Class Feedback
    ''' <summary>
    ''' Any exception gives Nothing, so a Nothing result may mean the lookup failed rather than that
    ''' the record does not exist.
    ''' </summary>
    Public Shared Function GetInfo(Id As Integer) As ValueObjects.Feedback
        Try
            Return DBContext.GetItem(Of ValueObjects.Feedback)(Id, Nothing, Nothing, CacheType.Site)
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(EventTypes.ErrorException, "Management.Feedback.GetInfo", ex.ToString, EventCodes.ManagementError, ex)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Deletes every record that List returns for the content id. List returns an empty list when
    ''' it fails, so a failed lookup deletes nothing and still returns True. If a delete throws
    ''' partway, the loop stops with the earlier records already deleted, and the method returns
    ''' False.
    ''' </summary>
    Public Shared Function DeleteAll(ContentId As Integer) As Boolean
        Try
            Dim MessagesList As List(Of ValueObjects.Feedback) = List(ContentId)
            For i As Int16 = 0 To MessagesList.Count - 1
                DBContext.DeleteItem(Of ValueObjects.Feedback)(MessagesList(i), Nothing, False)
            Next
            Return True
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(EventTypes.ErrorException, "Management.Contacts.DeleteAll", ex.ToString, EventCodes.ManagementError, ex)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' The record is looked up first, so an unknown id deletes nothing and still returns True; only
    ''' an exception gives False.
    ''' </summary>
    Public Shared Function Delete(Id As Integer) As Boolean
        Try
            Dim _Entity As ValueObjects.Feedback = DBContext.GetItem(Of ValueObjects.Feedback)(Id, Nothing, Nothing, CacheType.Site)
            If _Entity IsNot Nothing Then
                DBContext.DeleteItem(Of ValueObjects.Feedback)(_Entity, Nothing, False)
            End If
            Return True
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(EventTypes.ErrorException, "Management.Feedback.Delete", ex.ToString, EventCodes.ManagementError, ex)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' ItemInfo is passed ByRef, and the returned Id is read from it after AddItem. If ContentId is
    ''' 0 after the add, the throw sends control into the catch, so the caller gets 0 and an error
    ''' event is raised, just as when AddItem itself fails.
    ''' </summary>
    Public Shared Function Create(ByRef ItemInfo As ValueObjects.Feedback) As Integer
        Try
            DBContext.AddItem(Of ValueObjects.Feedback)(ItemInfo, Nothing)
            If ItemInfo.ContentId = 0 Then Throw New Exception("Error on saving feedback info")
            Return ItemInfo.Id
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(EventTypes.ErrorException, "Management.Feedback.Add", ex.ToString, EventCodes.ManagementError, ex)
            Return 0
        End Try
    End Function
    Public Shared Function Update(ByRef ItemInfo As ValueObjects.Feedback) As Boolean
        Try
            DBContext.UpdateItem(Of ValueObjects.Feedback)(ItemInfo, Nothing)
            Return True
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(EventTypes.ErrorException, "Management.Feedback.Update", ex.ToString, EventCodes.ManagementError, ex)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Records are filtered on ContentId equal to the argument and sorted by Subject first, with Id
    ''' as the second criterion.
    ''' </summary>
    Public Shared Function List(ContentId As Integer) As List(Of ValueObjects.Feedback)
        Try
            Dim _SortList As List(Of DMPAttributes.Interfaces.ISortCriteria) = Sort.CreateSortList("Subject", True)
            _SortList.Add(Sort.CreateSortCriteria("Id", False))

            Dim _FilterItem As DMPAttributes.FilterItem = Filter.CreateFilter(Expressions.CreateFilter("ContentId", DMPAttributes.Interfaces.IListFilter.CompareType.EqualTo, ContentId, True))


            Dim _List As IEnumerable(Of ValueObjects.Feedback) = DBContext.ListItems(Of ValueObjects.Feedback)(_SortList, _FilterItem, Nothing, 0, 0, Nothing, True, CacheType.Site)

            ' A Nothing result is replaced by an empty list, and the catch also returns an empty
            ' list, so callers such as DeleteAll never receive Nothing.
            If _List Is Nothing Then _List = New List(Of ValueObjects.Feedback)
            Return _List
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(EventTypes.ErrorException, "Management.Feedback.List", ex.ToString, EventCodes.ManagementError, ex)
            Return New List(Of ValueObjects.Feedback)
        End Try
    End Function
End Class

''' <summary>
''' Adds a feedback info record and returns its Id as read back after AddItem. Unlike
''' Feedback.Create, it makes no ContentId check and returns 0 only when an exception is raised.
''' </summary>
Public Class FeedBackInfo
    Public Shared Function Create(ByRef feedBackInfo As ValueObjects.FeedBackInfo) As Integer
        Try
            DBContext.AddItem(Of ValueObjects.FeedBackInfo)(feedBackInfo, Nothing)
            Return feedBackInfo.Id
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(EventTypes.ErrorException, "Management.FeedBackInfo.Create", ex.ToString, EventCodes.ManagementError, ex)
            Return 0
        End Try
    End Function
End Class
