' Static data access for Popup entities keyed by ContentId, all through DataMapper.DBContext.
' Every method catches any exception, raises a Warning event and returns Nothing, False or 0
' instead of throwing.
Imports DrataVia.DataMapper
Imports DrataVia.ValdaRex.ValueObjects
Imports DrataVia.ValdaRex.BaseModules.ValueObjects
Imports DrataVia.Monitoring
Imports DrataVia.ValdaRex.Management

Public Class Popup
    Public Shared Function GetInfo(ByVal Id As Integer) As ValueObjects.Popup
        Try
            Dim itemInfo As ValueObjects.Popup = DataMapper.DBContext.GetItem(Of ValueObjects.Popup)(Id)
            Return itemInfo
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(EventTypes.Warning, "Management.Popup.GetInfo", ex.ToString, EventCodes.ValdaRexError, ex)
            Return Nothing
        End Try
    End Function

    Public Shared Function Delete(ByVal Id As Integer) As Boolean
        Try
            Dim ItemToDelete As ValueObjects.Popup = DataMapper.DBContext.GetItem(Of ValueObjects.Popup)(Id)
            ' A missing popup is treated as already deleted and still returns True.
            If ItemToDelete IsNot Nothing Then
                DataMapper.DBContext.DeleteItem(Of ValueObjects.Popup)(ItemToDelete)
            End If
            Return True
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(EventTypes.Warning, "Management.Popup.Delete", ex.ToString, EventCodes.ValdaRexError, ex)
            Return False
        End Try
    End Function

    Public Shared Function Create(ByRef ItemInfo As ValueObjects.Popup) As Integer
        Try
            DBContext.AddItem(Of ValueObjects.Popup)(ItemInfo)
            ' AddItem is expected to set ContentId. A value still 0 is thrown into the catch,
            ' which returns 0 to the caller; this event is labelled "Add".
            If ItemInfo.ContentId = 0 Then Throw New Exception("Error on saving Popup info")
            Return ItemInfo.ContentId
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(EventTypes.Warning, "Management.Popup.Add", ex.ToString, EventCodes.ValdaRexError, ex)
            Return Nothing
        End Try
    End Function

    Public Shared Function Update(ByRef ItemInfo As ValueObjects.Popup) As Boolean
        Try
            ' True only means UpdateItem threw no exception.
            DataMapper.DBContext.UpdateItem(Of ValueObjects.Popup)(ItemInfo)
            Return True
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(EventTypes.Warning, "Management.Popup.Update", ex.ToString, EventCodes.ValdaRexError, ex)
            Return False
        End Try
    End Function
End Class
