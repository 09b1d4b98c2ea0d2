' Sends monitoring events to ASP.NET health-monitoring web events or, when those types cannot be
' loaded, to the System.Diagnostics trace listeners. Raise and RaiseSecurity both lead into
' RaiseDetailed. RaiseDetailed tries RaiseWebEvent first, and after the first TypeLoadException it
' sets the shared _NoWebEvents flag, so later calls in the app domain go straight to the trace
' path. On both paths the appSetting WFFramework.Monitoring.RaiseAllErrors decides whether
' error-type events also become an exception through ThrowError after being recorded. Audit,
' warning, performance, tracking, messaging, trace and information events never throw.
Namespace Global.DrataVia.Monitoring

    Public Class Events

        Public Shared Sub Raise(ByVal EventType As EventTypes, ByVal EventCategory As String, ByVal EventMessage As String, Optional ByVal EventCode As EventCodes = EventCodes.General, Optional ByVal EventSource As Object = Nothing)
            ' DetailCode is always 0 here; callers that need a detail code call RaiseDetailed
            ' themselves.
            RaiseDetailed(EventType, EventCategory, EventMessage, EventCode, 0, EventSource)
        End Sub


        ''' <summary>
        ''' Security audit: who or what was concerned (user, URL, ...) and the outcome, raised as an
        ''' audit event.
        ''' </summary>
        Public Shared Sub RaiseSecurity(ByVal EventCategory As String, ByVal Identity As String, ByVal EventMessage As String)
            ' EventTypes.Security is not one of the cases RaiseWebEvent names, so it is raised as
            ' a GeneralError web event. Both paths treat it as an error, so with RaiseAllErrors
            ' set this call throws. Example: Identity "user1" and message "denied" give "user1 :
            ' denied".
            Raise(EventTypes.Security, EventCategory, Identity & " : " & EventMessage, EventCodes.Security)
        End Sub

        ''' <summary>
        ''' The event goes to ASP.NET health monitoring. A runtime whose System.Web has no health
        ''' monitoring (Mono: no WebAuditEvent) writes it to the trace listeners instead, and throws
        ''' the same errors when WFFramework.Monitoring.RaiseAllErrors is set.
        ''' </summary>
        Public Shared Sub RaiseDetailed(ByVal EventType As EventTypes, ByVal EventCategory As String, ByVal EventMessage As String, ByVal EventCode As EventCodes, ByVal DetailCode As Integer, Optional ByVal EventSource As Object = Nothing)

            If Not _NoWebEvents Then
                Try
                    ' The web-event types appear only inside RaiseWebEvent, so a runtime without
                    ' them fails when that method is first compiled, and the failure arrives here
                    ' as a TypeLoadException. Any other exception, including the one from
                    ' ThrowError, reaches the caller, and the Return skips the trace write.
                    RaiseWebEvent(EventType, EventCategory, EventMessage, EventCode, DetailCode, EventSource)
                    Return
                Catch ex As TypeLoadException
                    _NoWebEvents = True
                End Try
            End If

            ' Enum values are written as numbers, under EventCategory as the trace category.
            ' Example: DetailCode 0 gives "<code> 0 <type>: message".
            Trace.WriteLine(String.Format("{0} {1} {2}: {3}", CInt(EventCode), DetailCode, CInt(EventType), EventMessage), EventCategory)

            Select Case EventType
                Case EventTypes.Audit, EventTypes.Warning, EventTypes.PerformanceMonitor, EventTypes.Tracking, EventTypes.Messaging, EventTypes.Trace, EventTypes.Information
                Case Else
                    ' The empty case lists the same non-error types that RaiseWebEvent raises
                    ' without throwing, so both paths throw for the same types. A setting that is
                    ' not a Boolean string makes Convert.ToBoolean throw FormatException.
                    If Not String.IsNullOrEmpty(Configuration.ConfigurationManager.AppSettings("WFFramework.Monitoring.RaiseAllErrors")) AndAlso Convert.ToBoolean(Configuration.ConfigurationManager.AppSettings("WFFramework.Monitoring.RaiseAllErrors")) Then ThrowError(EventCategory, EventMessage, EventCode, DetailCode, EventSource)
            End Select

        End Sub

        ''' <summary>
        ''' Shared by the whole app domain and never reset. Concurrent first calls may each try the
        ''' web path once before the flag is seen.
        ''' </summary>
        Private Shared _NoWebEvents As Boolean = False

        Private Shared Sub RaiseWebEvent(ByVal EventType As EventTypes, ByVal EventCategory As String, ByVal EventMessage As String, ByVal EventCode As EventCodes, ByVal DetailCode As Integer, Optional ByVal EventSource As Object = Nothing)

            ' THROW ERROR
            Dim ThrowCriticalError As Boolean = False
            ' Read for every event before the Select, so a malformed setting fails every event
            ' type, not only the error ones.
            If Not String.IsNullOrEmpty(Configuration.ConfigurationManager.AppSettings("WFFramework.Monitoring.RaiseAllErrors")) Then ThrowCriticalError = Convert.ToBoolean(Configuration.ConfigurationManager.AppSettings("WFFramework.Monitoring.RaiseAllErrors"))

            ' TYPE
            Select Case EventType

                    ' AUDIT
                Case EventTypes.Audit
                    Dim auditError As New AuditEvent(EventCategory, EventMessage, EventCode, DetailCode, EventSource)
                    auditError.Raise()

                    ' WARNING
                Case EventTypes.Warning
                    Dim warnError As New WarningEvent(EventCategory, EventMessage, EventCode, DetailCode, EventSource)
                    warnError.Raise()

                    ' PERFORMANCE MONITOR
                Case EventTypes.PerformanceMonitor
                    Dim perfError As New PerformanceMonitor(EventCategory, EventMessage, EventCode, DetailCode, EventSource)
                    perfError.Raise()

                    ' TRACKING
                Case EventTypes.Tracking
                    Dim trackError As New Tracking(EventCategory, EventMessage, EventCode, DetailCode, EventSource)
                    trackError.Raise()

                    ' MESSAGING
                Case EventTypes.Messaging
                    Dim msgError As New Messaging(EventCategory, EventMessage, EventCode, DetailCode, EventSource)
                    msgError.Raise()

                    ' CRITICAL ERROR
                Case EventTypes.CriticalError
                    Dim errorDetail As New CriticalError(EventCategory, EventMessage, EventCode, DetailCode, EventSource)
                    errorDetail.Raise()
                    If ThrowCriticalError Then ThrowError(EventCategory, EventMessage, EventCode, DetailCode, EventSource)

                    ' NON-CRITICAL ERROR
                Case EventTypes.NonCriticalError
                    Dim errorDetail As New NonCriticalError(EventCategory, EventMessage, EventCode, DetailCode, EventSource)
                    errorDetail.Raise()
                    If ThrowCriticalError Then ThrowError(EventCategory, EventMessage, EventCode, DetailCode, EventSource)

                    ' DATA BASE ACCESS ERROR
                Case EventTypes.DataAccessError
                    Dim errorDetail As New DataAccessError(EventCategory, EventMessage, EventCode, DetailCode, EventSource)
                    errorDetail.Raise()
                    If ThrowCriticalError Then ThrowError(EventCategory, EventMessage, EventCode, DetailCode, EventSource)

                    ' LOG TRACING
                Case EventTypes.Trace
                    ' Trace events carry only the message; category, codes and source are dropped.
                    Dim trcEvt As New TraceEvent(EventMessage)
                    trcEvt.Raise()

                    ' GENERAL INFORMATION
                Case EventTypes.Information
                    Dim infoEvt As New InformationEvent(EventCategory, EventMessage, EventCode, DetailCode, EventSource)
                    infoEvt.Raise()

                ' Every type not named above, EventTypes.Security included, is raised here as a
                ' general error and can throw.
                Case Else
                    ' GENERIC ERROR
                    Dim genericError As New GeneralError(EventCategory, EventMessage, EventCode, DetailCode, EventSource)
                    genericError.Raise()
                    If ThrowCriticalError Then ThrowError(EventCategory, EventMessage, EventCode, DetailCode, EventSource)

            End Select

        End Sub

        ''' <summary>
        ''' Builds four CR LF lines and throws them as a plain Exception. When EventSource's type
        ''' name contains "exception" in any case, the Message line holds EventSource.ToString()
        ''' instead of EventMessage. Example: category "License", code General, detail 0 give
        ''' "Category : License", "Message  : …", "Code     : General", "DetailCode : 0".
        ''' </summary>
        Private Shared Sub ThrowError(ByVal EventCategory As String, ByVal EventMessage As String, ByVal EventCode As EventCodes, ByVal DetailCode As Integer, ByVal EventSource As Object)

            ' START TO GENERATE ERROR STRING
            Dim errorString As String = "Category : " & EventCategory & vbCrLf

            ' VERIFICA SE A SOURCE DE ORIGEM É UMA EXCEÇÃO
            If EventSource Is Nothing OrElse (EventSource.GetType().Name.ToLower().IndexOf("exception") = -1) Then
                ' OUTRO TIPO DE SOURCE
                errorString &= "Message  : " & EventMessage & vbCrLf
            Else
                ' SOURCE FROM EXCEPTION
                errorString &= "Message  : " & EventSource.ToString & vbCrLf
            End If

            ' ERROR CODE AND DETAIL
            errorString &= "Code     : " & EventCode.ToString & vbCrLf
            errorString &= "DetailCode : " & DetailCode.ToString & vbCrLf

            ' RAISE ERROR
            Throw New Exception(errorString)

        End Sub

    End Class 'Events

End Namespace
