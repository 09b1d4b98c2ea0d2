' Wraps the DataMapper get, delete, add and update calls for HtmlView records. Each method logs
' any exception as a warning and signals failure through its return value instead of throwing.
' GetInfo returns Nothing on error, Delete and Update return False, and Create returns 0.
Imports DrataVia.DataMapper
Imports DrataVia.ValdaRex.ValueObjects
Imports DrataVia.ValdaRex.BaseModules.ValueObjects
Imports DrataVia.Monitoring
Imports DrataVia.ValdaRex.Management

Public Class HTMLView
    Public Shared Function GetInfo(ByVal Id As Integer) As ValueObjects.HtmlView
        Try
            Dim Info As ValueObjects.HtmlView = DataMapper.DBContext.GetItem(Of ValueObjects.HtmlView)(Id)
            Return Info
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(EventTypes.Warning, "Management.HTMLView.GetInfo", ex.ToString, EventCodes.ValdaRexError, ex)
            Return Nothing
        End Try
    End Function

    Public Shared Function Delete(ByVal Id As Integer) As Boolean
        Try
            Dim ItemToDelete As ValueObjects.HtmlView = DataMapper.DBContext.GetItem(Of ValueObjects.HtmlView)(Id)
            ' A missing record is not treated as an error, so Delete still returns True when
            ' nothing was found to remove.
            If ItemToDelete IsNot Nothing Then
                DataMapper.DBContext.DeleteItem(Of ValueObjects.HtmlView)(ItemToDelete)
            End If
            Return True
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(EventTypes.Warning, "Management.HTMLView.Delete", ex.ToString, EventCodes.ValdaRexError, ex)
            Return False
        End Try
    End Function

    Public Shared Function Create(ByRef HTMLInfo As ValueObjects.HtmlView) As Integer
        Try
            DBContext.AddItem(Of ValueObjects.HtmlView)(HTMLInfo)
            ' A ContentId that is still 0 after AddItem counts as a failed save and is sent to the
            ' catch block, which logs it.
            If HTMLInfo.ContentId = 0 Then
                Throw New Exception("Error on saving HTMLVIEW info")
            End If

            Return HTMLInfo.ContentId
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(EventTypes.Warning, "Management.HTMLVIEW.Add", ex.ToString, EventCodes.ValdaRexError, ex)
            ' Nothing converts to 0 for an Integer return, so callers see 0 on failure.
            Return Nothing
        End Try
    End Function

    Public Shared Function Update(ByRef HTMLInfo As ValueObjects.HtmlView) As Boolean
        Try
            DataMapper.DBContext.UpdateItem(Of ValueObjects.HtmlView)(HTMLInfo)
            Return True
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(EventTypes.Warning, "Management.HTMLVIEW.Update", ex.ToString, EventCodes.ValdaRexError, ex)
            Return False
        End Try
    End Function
End Class
