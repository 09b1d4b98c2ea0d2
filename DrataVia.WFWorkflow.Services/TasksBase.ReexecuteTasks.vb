' Periodic task that re-executes scheduled workflow actions through Manager, every 15 minutes by
' default, and interrupts scheduled-action execution when the task is stopped.
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Domain
Imports DrataVia.Library.Setting.SettingsFactory
Imports DrataVia.Monitoring
Public Class ReexecuteTasks
    Inherits LorvavexPeriodicTaskBase
#Region "Base Implementations"
#Region "Task Properties"
    Protected Overrides ReadOnly Property TaskName As String
        Get
            Return "Lorvavex Item Re-Execution"
        End Get
    End Property

    Public Overrides ReadOnly Property TaskOrder As Integer
        Get
            Return 10
        End Get
    End Property

    Private _ExecDelay As TimeSpan?
    Protected Overrides Property ExecDelay As TimeSpan?
        Get
            If Not _ExecDelay.HasValue OrElse _ExecDelay Is Nothing Then
                _ExecDelay = New TimeSpan(0, 15, 0)
            End If
            Return _ExecDelay
        End Get
        Set(value As TimeSpan?)
            _ExecDelay = value
        End Set
    End Property
#End Region

    Protected Overrides Function ProcessItem() As Boolean
        Manager.ReExecutaAcoesAgendadas()
        ' Returns False whatever the re-execution did.
        Return False
    End Function

    Public Overrides Sub StopProcess()
        ' Interrupts Manager's scheduled actions before the base stop logic runs.
        Manager.InterrompeExecucaoAcoesAgendadas()
        MyBase.StopProcess()
    End Sub

#End Region

End Class
