Imports DrataVia.Monitoring

''' <summary>
''' Progress and error lines of the archiving service, written to the program's event log.
''' </summary>
Public Class Logs

    Public Shared Sub WriteLog(category As String, message As String, Optional entryType As EventLogEntryType = EventLogEntryType.Information)
        Select Case entryType
            Case EventLogEntryType.Error
                Events.Raise(EventTypes.GeneralError, category, message, EventCodes.ArchiveItem, Nothing)
            Case EventLogEntryType.Warning
                Events.Raise(EventTypes.Warning, category, message, EventCodes.ArchiveItem, Nothing)
            Case Else
                Events.Raise(EventTypes.Information, category, message, EventCodes.ArchiveItem, Nothing)
        End Select
    End Sub

End Class
