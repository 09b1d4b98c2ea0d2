' Writes each ASP.NET health-monitoring event to the Windows event log, taking the source and
' entry type from tags in the event's text. Shutdown and Flush do nothing because ProcessEvent
' writes each entry immediately.
Imports System.Web.Management
Imports DrataVia.Library.Text

Public Class WFToolsEventLog
    Inherits WebEventProvider
    Public Overrides Sub Shutdown()
    End Sub
    Public Overrides Sub Flush()
    End Sub
    Public Overrides Sub ProcessEvent(eventRaised As WebBaseEvent)
        Try
            Dim sEvent As String = eventRaised.ToString().Replace(vbLf, vbCrLf)
            Dim sCategory As String = GetEnclosedContent(sEvent, "<CATEGORY>", "</CATEGORY>", 0, False)
            Dim sEventType As String = GetEnclosedContent(sEvent, "<EVENTTYPE>", "</EVENTTYPE>", 0, False)
            Dim eActualEventType As System.Diagnostics.EventLogEntryType = Diagnostics.EventLogEntryType.Information
            ' This check is a case-insensitive substring match that runs before the warning check,
            ' so "WebErrorEvent" becomes Error; any type without ERR or WARNING stays Information.
            If sEventType.ToUpper().IndexOf("ERR") <> -1 Then
                eActualEventType = Diagnostics.EventLogEntryType.Error

            ElseIf sEventType.ToUpper().IndexOf("WARNING") <> -1 Then
                eActualEventType = Diagnostics.EventLogEntryType.Warning
            End If

            If String.IsNullOrWhiteSpace(sCategory) Then
                sCategory = "Lorvavex Event"
            End If
            ' The source is registered under the configured log before the first write, which
            ' needs administrative rights, so a failure here ends in the empty catch.
            If Not Diagnostics.EventLog.SourceExists(sCategory) Then
                Diagnostics.EventLog.CreateEventSource(sCategory, Tools.GetEventLogName())
            End If
            Diagnostics.EventLog.WriteEntry(sCategory, eventRaised.ToString(), eActualEventType)
        Catch ex As Exception
            ' This usually means permission is denied on the log.
        End Try
    End Sub
End Class
