''' <summary>
''' Helpers of the event providers.
''' </summary>
Friend NotInheritable Class Tools

    Private Sub New()
    End Sub

    ''' <summary>
    ''' The Windows event log that a new event source is created in: the Application log, where
    ''' web applications write.
    ''' </summary>
    Public Shared Function GetEventLogName() As String
        Return "Application"
    End Function

End Class
