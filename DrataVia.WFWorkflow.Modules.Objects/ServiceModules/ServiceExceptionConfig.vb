' Describes one error output of a service call as a title plus an HTTP status range, which is
' turned into the text Value that ToString displays.
Namespace ServiceModules
<Serializable()>
Public Class ServiceExceptionConfig
    Public Property Title() As String
    Public Property InitialStatusCode() As Integer
    Public Property FinalStatusCode() As Integer
    Public ReadOnly Property Value() As String
        Get
            ' Either code outside 100 to 599 gives exception; otherwise the range is printed in
            ' the order stored, so codes 500 and 404 give http-status: 500~404.
            If Math.Min(InitialStatusCode, FinalStatusCode) < 100 OrElse Math.Max(InitialStatusCode, FinalStatusCode) > 599 Then
                Return "exception"
            End If

            Return String.Format("http-status: {0}~{1}", InitialStatusCode, FinalStatusCode)
        End Get
    End Property

    Public Overrides Function ToString() As String
        ' Missing or generated titles show only the bare Value.
        If Title Is Nothing OrElse "exception".Equals(Title, StringComparison.InvariantCultureIgnoreCase) OrElse Title.StartsWith("http-status", StringComparison.InvariantCultureIgnoreCase) Then
            Return Value
        End If

        Return String.Format("{0} [{1}]", Title, Value)
    End Function
End Class
End Namespace
