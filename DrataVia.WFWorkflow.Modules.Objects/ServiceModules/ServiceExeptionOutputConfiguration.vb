' Applies the same status-range rule as ServiceExceptionConfig, but as an output configuration
' whose Value is always derived from the two codes.
Namespace ServiceModules
<Serializable()>
Friend Class ServiceExeptionOutputConfiguration
    Implements IOutputActivityConfiguration

    Public Property Title() As String Implements IOutputActivityConfiguration.Title
    ''' <summary>
    ''' The setter discards what it is given, so no assignment, including one made while
    ''' deserializing, changes Value.
    ''' </summary>
    Friend Property Value() As String Implements IOutputActivityConfiguration.Value
        Get
            If Math.Min(InitialStatusCode, FinalStatusCode) < 100 OrElse Math.Max(InitialStatusCode, FinalStatusCode) > 599 Then
                Return "exception"
            End If

            Return String.Format("http-status: {0}~{1}", InitialStatusCode, FinalStatusCode)
        End Get

        Set(value As String)
            'do nothing
        End Set
    End Property

    Public Property InitialStatusCode() As Integer
    Public Property FinalStatusCode() As Integer

    Public Overrides Function ToString() As String
        ' Unlike ServiceExceptionConfig, a Nothing title is not shown bare. It reaches the format
        ' call, so codes 404 and 404 give a space followed by [http-status: 404~404].
        If "exception".Equals(Title, StringComparison.InvariantCultureIgnoreCase) OrElse (Title IsNot Nothing AndAlso Title.StartsWith("http-status", StringComparison.InvariantCultureIgnoreCase)) Then
            Return Value
        End If

        Return String.Format("{0} [{1}]", Title, Value)
    End Function
End Class
End Namespace
