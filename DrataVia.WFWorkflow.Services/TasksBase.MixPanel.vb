' Periodic task that stores a usage summary as a LorvavexConfig record. GetConfig builds the text
' from process and active-item counts. UpdateMixPanelData saves it with type and alias
' LORVAVEX.MIXPANEL and ConfigId 1.
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Domain
Imports DrataVia.Library.Setting.SettingsFactory
Public Class MixPanel
    Inherits LorvavexPeriodicTaskBase
#Region "Base Implementations"
#Region "Task Properties"
    Protected Overrides ReadOnly Property TaskName As String
        Get
            Return "MixPanel Info"
        End Get
    End Property

    Public Overrides ReadOnly Property TaskOrder As Integer
        Get
            Return 300
        End Get
    End Property

    Private _ExecDelay As TimeSpan?
    Protected Overrides Property ExecDelay As TimeSpan?
        Get
            If Not _ExecDelay.HasValue OrElse _ExecDelay Is Nothing Then
                ' The interval comes from Lorvavex.Mixpanel.TimeSpan, or is 1440 minutes (24
                ' hours) when that setting yields no value.
                _ExecDelay = Tools.GetTimespanFromConfig("Lorvavex.Mixpanel.TimeSpan")
                If Not _ExecDelay.HasValue Then
                    _ExecDelay = New TimeSpan(0, 1440, 0)
                End If
            End If
            Return _ExecDelay
        End Get
        Set(value As TimeSpan?)
            _ExecDelay = value
        End Set
    End Property
#End Region
#End Region
#Region "Task Implementation"
    Protected Overrides Function ProcessItem() As Boolean
        UpdateMixPanelData()
        ' Returns False whatever the save did.
        Return False
    End Function
    Private Sub UpdateMixPanelData()
        Dim config As New Objects.LorvavexConfig With {
            .ConfigType = "LORVAVEX.MIXPANEL",
            .ConfigData = GetConfig(),
            .ConfigAlias = "LORVAVEX.MIXPANEL",
            .ConfigId = 1
        }
        Domain.LorvavexConfig.SaveInfo(config)

    End Sub

    Private Function GetConfig() As String
        ' Three counts joined by semicolons: for example, 12, 3 and 450 give 12;3;450.
        Return $"{Domain.Processo.ListCount(True)};{Domain.Processo.ListCount(False)};{Domain.ItemProcessoAtivo.Count(0, -1, -1, "")}"
    End Function

#End Region
End Class
