Imports DrataVia.Monitoring

Namespace Configuration

    ''' <summary>
    ''' Application start of the portal. Global_asax runs Start once, on the first request, before
    ''' PageRequest.BeginRequest.
    ''' </summary>
    Public Class Application

        Public Shared Sub Start()
            ' Read the portal settings (and the home page) into the application state
            Management.Settings.ReloadSettings()

            ' Run the scheduled page swaps that are due
            Try
                Tools.Scheduler.ExecuteScheduler()
            Catch ex As Exception
                Events.Raise(EventTypes.Error, "Application Start", ex.ToString, EventCodes.ValdaRex, ex)
            End Try
        End Sub

    End Class

End Namespace
