' Wraps DBContext for page schedule records. Each call catches exceptions, raises a MajorError
' event and returns a neutral value instead of throwing: Nothing, False, 0 or an empty list.
' Delete and Create also log an information event with the in and out page ids.
Imports DrataVia.ValdaRex.ValueObjects
Imports DrataVia.Monitoring
Imports DrataVia.DataMapper
Imports DrataVia.Library
Imports System.Web
Imports DrataVia.DataMapper.DMPAttributes

Public Class Schedule

    Public Shared Function GetInfo(ByVal Id As Integer) As PageSchedule
        Try
            Return DBContext.GetItem(Of PageSchedule)(Id, Nothing, Nothing, CacheManagement.CacheType.Default)
        Catch ex As Exception
            Events.Raise(EventTypes.MajorError, "Management.HeaderFooter.GetInfo", ex.ToString, EventCodes.ContentManagement, ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The record is loaded first so that a missing id returns False, and so that the event can log
    ''' the page ids of the deleted schedule.
    ''' </summary>
    Public Shared Function Delete(ByVal Id As Integer) As Boolean
        Try
            Dim PageScheduleInfo As PageSchedule = DBContext.GetItem(Of PageSchedule)(Id, Nothing, Nothing, CacheManagement.CacheType.Default)
            If PageScheduleInfo Is Nothing Then Return False
            DBContext.DeleteItem(Of PageSchedule)(PageScheduleInfo, Nothing, False)
            Events.Raise(EventTypes.Information, "Management.PageSchedule.Delete", "InID : " & PageScheduleInfo.PageInId & " OutId : " & PageScheduleInfo.PageOutId, EventCodes.ContentManagement, Nothing)
            Return True
        Catch ex As Exception
            Events.Raise(EventTypes.MajorError, "Management.PageSchedule.Delete", ex.ToString, EventCodes.ContentManagement, ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the Id that AddItem set on the ByRef object, or 0 after an error.
    ''' </summary>
    Public Shared Function Create(ByRef PageScheduleInfo As PageSchedule) As Integer
        Try
            DBContext.AddItem(PageScheduleInfo, Nothing)
            Events.Raise(EventTypes.Information, "Management.PageSchedule.Create", "InID : " & PageScheduleInfo.PageInId & " OutId : " & PageScheduleInfo.PageOutId & " @" & PageScheduleInfo.Schedule.ToString, EventCodes.ContentManagement, Nothing)
            Return PageScheduleInfo.Id
        Catch ex As Exception
            Events.Raise(EventTypes.MajorError, "Management.Container.Create", ex.ToString, EventCodes.ContentManagement, ex)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Nothing is logged on success; only failures raise an event.
    ''' </summary>
    Public Shared Function Update(ByRef PageScheduleInfo As PageSchedule) As Boolean
        Try
            DBContext.UpdateItem(PageScheduleInfo, Nothing)
            Return True
        Catch ex As Exception
            Events.Raise(EventTypes.MajorError, "Management.PageScheduleInfo.Update", ex.ToString, EventCodes.ContentManagement, ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the schedules whose Schedule value falls in the range from StartDate to EndDate.
    ''' </summary>
    Public Shared Function List(ByVal StartDate As Date, ByVal EndDate As Date) As List(Of PageSchedule)
        Try
            ' The setting is read as text with a default of "false". While it parses as True, no
            ' schedules are returned; text that is not a boolean throws and also ends in an empty
            ' list.
            If System.Boolean.Parse(DrataVia.Library.Settings.GetSetting(Of String)("ValdaRex.SetupMode", "false")) Then Return New List(Of PageSchedule)
            Dim pages As IEnumerable(Of PageSchedule) = DBContext.ListItems(Of PageSchedule)(Nothing, Filter.CreateFilter(Expressions.CreateRangeFilter("Schedule", StartDate, EndDate)), Nothing, 0, 0, Nothing, True, CacheManagement.CacheType.Default)
            Dim l As New List(Of PageSchedule)
            ' The results are copied into a concrete List so callers get a List(Of PageSchedule).
            For i As Integer = 0 To (pages.Count - 1) 'conversion to boost llist performance
                l.Add(pages(i))
            Next
            Return l
        Catch ex As Exception
            Events.Raise(EventTypes.MajorError, "Management.Content.List", ex.ToString, EventCodes.ContentManagement, ex)
            Return New List(Of PageSchedule)
        End Try
    End Function

End Class
