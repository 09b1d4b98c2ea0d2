' Static data-access wrappers for a user's complementary record, all going through
' DataMapper.DBContext with an integer Id. GetInfo and GetComplete read that Id as two types,
' UserComplement and UserComplete. Both return a new empty object when nothing is found, but
' Nothing after an exception. Each method logs failures as Error events under a
' Management.UserComplement source and returns a fallback value instead of throwing.
Imports DrataVia.ValdaRex.ValueObjects
Imports DrataVia.Monitoring
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.DataMapper
Imports DrataVia.Library.CacheManagement
Public Class UserComplement


    Public Shared Function GetInfo(ByVal Id As Integer) As ValueObjects.UserComplement
        Try
            Dim result As ValueObjects.UserComplement = DataMapper.DBContext.GetItem(Of ValueObjects.UserComplement)(Id, Nothing, Nothing, CacheType.Default)
            If result Is Nothing Then
                result = New ValueObjects.UserComplement
            End If
            Return result
        Catch ex As Exception
            Events.Raise(EventTypes.Error, "Management.UserComplement.GetInfo", ex.ToString(), EventCodes.ValdaRex, ex)
            Return Nothing
        End Try
    End Function
    Public Shared Function GetComplete(ByVal Id As Integer) As UserComplete
        Try
            Dim result As UserComplete = DataMapper.DBContext.GetItem(Of UserComplete)(Id, Nothing, Nothing, CacheType.Default)
            If result Is Nothing Then
                result = New UserComplete
            End If
            Return result
        Catch ex As Exception
            Events.Raise(EventTypes.Error, "Management.UserComplement.GetComplete", ex.ToString(), EventCodes.ValdaRex, ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Unlike deletes that raise Security events, this one raises an event only on error. True
    ''' means DeleteItem did not throw.
    ''' </summary>
    Public Shared Function Delete(ByVal Id As Integer) As Boolean
        Try
            DataMapper.DBContext.DeleteItem(Of ValueObjects.UserComplement)(CStr(Id), String.Empty, False)
            Return True
        Catch ex As Exception
            Events.Raise(EventTypes.Error, "Management.UserComplement.Delete", ex.ToString(), EventCodes.ValdaRex, ex)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Success is judged by UserId rather than by an Id field. A UserId still 0 after AddItem is
    ''' treated as a failed save. The thrown exception is logged by the same catch as any other
    ''' failure, and 0 is returned.
    ''' </summary>
    Public Shared Function Create(ByRef ItemInfo As ValueObjects.UserComplement) As Integer
        Try
            DataMapper.DBContext.AddItem(Of ValueObjects.UserComplement)(ItemInfo, Nothing)
            If ItemInfo.UserId = 0 Then
                Throw New Exception("Error on saving UserComplement info")
            End If
            Return ItemInfo.UserId
        Catch ex As Exception
            Events.Raise(EventTypes.Error, "Management.UserComplement.Add", ex.ToString(), EventCodes.ValdaRex, ex)
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' True means UpdateItem returned without throwing. ItemInfo is not reassigned here.
    ''' </summary>
    Public Shared Function Update(ByRef ItemInfo As ValueObjects.UserComplement) As Boolean
        Try
            DataMapper.DBContext.UpdateItem(Of ValueObjects.UserComplement)(ItemInfo, Nothing)
            Return True
        Catch ex As Exception
            Events.Raise(EventTypes.Error, "Management.UserComplement.Update", ex.ToString(), EventCodes.ValdaRex, ex)
            Return False
        End Try
    End Function
End Class
