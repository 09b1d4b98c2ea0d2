''' <summary>
''' Holds optional ids locating where a downloaded file came from, written to and read from one
''' colon-separated string. Serialize writes seven fields, with missing ids as 0 and a missing Guid
''' as empty text. Deserialize needs at least six parts or returns Nothing, and ParseNullable maps
''' 0, negative or non-numeric parts to Nothing, so zero means absent both ways. For example, only
''' ProcessId 5 gives 5:0:0:0:0:0: and reads back as ProcessId 5 with the rest Nothing. The Guid is
''' kept only when a seventh part parses.
''' </summary>
Public Class FileDownloadSourceContext

    Public Property ProcessId As Integer?
    Public Property ActivityId As Integer?
    Public Property ItemId As Integer?
    Public Property PageId As Integer?
    Public Property ContentId As Integer?
    Public Property ModuleInstanceId As Integer?
    Public Property OriginModuleGuid As Guid?

    Public Function Serialize() As String
        Return $"{If(Me.ProcessId.HasValue, Me.ProcessId.Value, 0)}:{If(Me.ActivityId.HasValue, Me.ActivityId.Value, 0)}:{If(Me.ItemId.HasValue, Me.ItemId.Value, 0)}:{If(Me.PageId.HasValue, Me.PageId.Value, 0)}:{If(Me.ContentId.HasValue, Me.ContentId.Value, 0)}:{If(Me.ModuleInstanceId.HasValue, Me.ModuleInstanceId.Value, 0)}:{If(Me.OriginModuleGuid.HasValue, Me.OriginModuleGuid.Value.ToString, String.Empty)}"
    End Function

    Public Shared Function Deserialize(s As String) As FileDownloadSourceContext
        If String.IsNullOrWhiteSpace(s) Then Return Nothing
        Dim parts As String() = s.Split(":"c)
        If parts.Length < 6 Then Return Nothing
        Dim result As New FileDownloadSourceContext With {
            .ProcessId = ParseNullable(parts(0)),
            .ActivityId = ParseNullable(parts(1)),
            .ItemId = ParseNullable(parts(2)),
            .PageId = ParseNullable(parts(3)),
            .ContentId = ParseNullable(parts(4)),
            .ModuleInstanceId = ParseNullable(parts(5))
        }
        Dim g As Guid
        If parts.Length > 6 AndAlso Not String.IsNullOrWhiteSpace(parts(6)) AndAlso Guid.TryParse(parts(6), g) Then
            result.OriginModuleGuid = g
        End If
        Return result
    End Function

    Private Shared Function ParseNullable(s As String) As Integer?
        Dim x As Integer
        If Integer.TryParse(s, x) AndAlso x > 0 Then Return x
        Return Nothing
    End Function

End Class
