' Periodic task that runs scheduled workflow actions through Manager. It replaces the base
' due-time check and interrupts the actions when the task stops.
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Domain
Imports DrataVia.Library
Imports DrataVia.Library.Setting.SettingsFactory
Imports DrataVia.Monitoring

Public Class ExecWorkflow
    Inherits LorvavexPeriodicTaskBase

#Region "Base Implementation"
#Region "Task Properties"

    Protected Overrides ReadOnly Property TaskName As String
        Get
            Return "Lorvavex Item Execution"
        End Get
    End Property

    Public Overrides ReadOnly Property TaskOrder As Integer
        Get
            Return -10
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Never due while stopping. Otherwise it is due once ExecDelay has passed since lastExec: for
    ''' example, a last run at 10:00:00 with a 30-second delay is due from 10:00:30. With no last
    ''' run or no delay, it is always due.
    ''' </summary>
    Protected Friend Overrides Function NeedsExecution() As Boolean
        If IsStopping Then
            Return False
        End If
        If lastExec.HasValue AndAlso ExecDelay.HasValue Then
            Return Now >= lastExec.Value.AddSeconds(ExecDelay.Value.TotalSeconds)
        End If
        Return True
    End Function
    Protected Overrides Function ProcessItem() As Boolean

        Manager.ExecutaAcoesAgendadas()
        Return False


    End Function

    ''' <summary>
    ''' Asks Manager to interrupt scheduled actions first, then runs the base stop logic.
    ''' </summary>
    Public Overrides Sub StopProcess()
        Manager.InterrompeExecucaoAcoesAgendadas()
        MyBase.StopProcess()
    End Sub
#End Region
End Class
