Imports System.Diagnostics
Imports System.IO
Imports DrataVia.Monitoring
Imports Xunit

Namespace License

    ''' <summary>
    ''' Mono's System.Web has no health monitoring (no WebAuditEvent, no WebEventProvider), so here
    ''' the events reach the trace listeners, the way Events takes on such a runtime.
    ''' </summary>
    Public Class MonitoringTests

        Private Shared Function Capture(action As Action) As String
            Dim writer As New StringWriter()
            Dim listener As New TextWriterTraceListener(writer)
            Trace.Listeners.Add(listener)
            Try
                action()
                listener.Flush()
            Finally
                Trace.Listeners.Remove(listener)
            End Try
            Return writer.ToString()
        End Function

        <Fact>
        Public Sub RaisedEventReachesTheListeners()
            Dim output = Capture(Sub() Events.Raise(EventTypes.Error, "Tests.Monitoring", "event one", EventCodes.ValdaRex))

            Assert.Contains("Tests.Monitoring", output)
            Assert.Contains("event one", output)
            Assert.Contains(CInt(EventCodes.ContentManagement).ToString(), output)
        End Sub

        <Fact>
        Public Sub SecurityEventNamesWhoItConcerns()
            Dim output = Capture(Sub() Events.RaiseSecurity("Authentication", "jdoe", "DENIED"))

            Assert.Contains("Authentication", output)
            Assert.Contains("jdoe : DENIED", output)
            Assert.Contains(CInt(EventTypes.Audit).ToString(), output)
        End Sub

    End Class

End Namespace
