' Static wrappers around DBContext for heir records with site-level caching. Each method logs any
' exception as a management error event and returns Nothing, False or 0 instead of rethrowing.
Imports DrataVia.Monitoring
Imports DrataVia.DataMapper

Public Class Heir
    Public Shared Function GetInfo(Id As Integer) As ValueObjects.Heir
        Try
            Return DBContext.GetItem(Of ValueObjects.Heir)(Id, Nothing, Nothing, Library.CacheManagement.CacheType.Site)
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(EventTypes.ErrorException, "Management.Heir.GetInfo", ex.ToString, EventCodes.ManagementError, ex)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' The record is looked up first, so an unknown id deletes nothing and returns True.
    ''' </summary>
    Public Shared Function Delete(Id As Integer) As Boolean
        Try
            Dim _Entity As DrataVia.ValdaRex.BaseModules.ValueObjects.Heir = DBContext.GetItem(Of DrataVia.ValdaRex.BaseModules.ValueObjects.Heir)(Id, Nothing, Nothing, DrataVia.Library.CacheManagement.CacheType.Site)
            If _Entity IsNot Nothing Then
                DBContext.DeleteItem(Of DrataVia.ValdaRex.BaseModules.ValueObjects.Heir)(_Entity, Nothing, False)
            End If
            Return True
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(EventTypes.ErrorException, "Management.Heir.Delete", ex.ToString, EventCodes.ManagementError, ex)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' If ContentId is 0 after AddItem, the throw sends control into the catch and the method
    ''' returns 0. Unlike Feedback.Create, a successful add returns the record's ContentId rather
    ''' than its Id.
    ''' </summary>
    Public Shared Function Create(ByRef HeirInfo As ValueObjects.Heir) As Integer
        Try
            DBContext.AddItem(Of ValueObjects.Heir)(HeirInfo, Nothing)
            If HeirInfo.ContentId = 0 Then Throw New Exception("Error on saving Heir info")
            Return HeirInfo.ContentId
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(EventTypes.ErrorException, "Management.Heir.Add", ex.ToString, EventCodes.ManagementError, ex)
            Return 0
        End Try
    End Function
    Public Shared Function Update(ByRef HeirInfo As ValueObjects.Heir) As Boolean
        Try
            DBContext.UpdateItem(Of ValueObjects.Heir)(HeirInfo, Nothing)
            Return True
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(EventTypes.ErrorException, "Management.Heir.Update", ex.ToString, EventCodes.ManagementError, ex)
            Return False
        End Try
    End Function
End Class
