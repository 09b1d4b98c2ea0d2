' Periodic task that closes finished workflow items in batches. Each run lists up to a configured
' number of closed active items and finalizes them one at a time, raising debug events before and
' after each one. It runs only when batch-close mode is switched on, at an interval taken from
' configuration.
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Domain
Imports DrataVia.Library.Setting.SettingsFactory
Imports DrataVia.Monitoring
Public Class MoveFinishedItems
    Inherits LorvavexPeriodicTaskBase

#Region "Base implementation"

#Region "Task Properties"

    Protected Overrides ReadOnly Property TaskName As String
        Get
            Return "Lorvavex Batch Close items"
        End Get
    End Property

    Public Overrides ReadOnly Property TaskOrder As Integer
        Get
            Return 999
        End Get
    End Property

    Private _IsDisabled As Boolean? = Nothing
    Protected Overrides Property IsDisabled As Boolean
        Get
            If Not _IsDisabled.HasValue OrElse _IsDisabled Is Nothing Then
                ' Disabled unless Lorvavex.Workflow.CloseItemInBatchMode is true. The setting is
                ' evaluated once and cached.
                _IsDisabled = Not Library.Settings.GetSetting(Of Boolean)("Lorvavex.Workflow.CloseItemInBatchMode", False)
            End If
            Return _IsDisabled.Value
        End Get
        Set(value As Boolean)
            _IsDisabled = value
        End Set
    End Property

    Private _ExecDelay As TimeSpan?
    Protected Overrides Property ExecDelay As TimeSpan?
        Get
            If Not _ExecDelay.HasValue OrElse _ExecDelay Is Nothing Then
                ' If the config helper returns Nothing, the delay falls back to 10 minutes.
                _ExecDelay = If(Domain.Tools.Dados.GetTimespanFromConfig("Lorvavex.Workflow.CloseItemTimespan"), New TimeSpan(0, 10, 0))
            End If
            Return _ExecDelay
        End Get
        Set(value As TimeSpan?)
            _ExecDelay = value
        End Set
    End Property
#End Region

    Protected Overrides Function ProcessItem() As Boolean
        ' The batch size comes from Lorvavex.Workflow.CloseItemBatchSize, and is 10 when the
        ' setting is absent.
        Dim ListItensParaFinalizar = Domain.ItemProcessoAtivo.ListClosed(Library.Settings.GetSetting(Of Integer)("Lorvavex.Workflow.CloseItemBatchSize", 10))
        ' A null or empty list ends the run with nothing done.
        If (ListItensParaFinalizar IsNot Nothing) AndAlso ListItensParaFinalizar.Any Then
            For Each ItemParaFinalizar As Objects.ItemProcesso In ListItensParaFinalizar
                Monitoring.Events.Raise(EventTypes.Debug, "MoveFinishedItems", $"Item Close [{ItemParaFinalizar.Item.Id}/{ItemParaFinalizar.Id}] - START -", EventCodes.EVT_111000)
                ' There is no Try here, so an exception stops the rest of the batch until the next
                ' run.
                Domain.Engine.ControleItem.FinalizaItemProcesso(ItemParaFinalizar, False)
                Monitoring.Events.Raise(EventTypes.Debug, "MoveFinishedItems", $"Item Close [{ItemParaFinalizar.Item.Id}/{ItemParaFinalizar.Id}] - END -", EventCodes.EVT_111000)
            Next
        End If

        ' always false since it seems like it could slam the database, so we'll throttle.
        Return False


    End Function

#End Region
End Class
