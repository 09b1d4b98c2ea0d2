' Scheduled task that archives workflow items by calling Manager.ExecutaArquivamento once per run.
' It passes its own Log method so the archiving can write into this task's log. It overrides the
' base task's timing and enable properties with lazily stored defaults: start 02:00, end 03:00,
' one day between runs, and an off switch driven by the Lorvavex.ArchiveItems setting.
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Domain
Imports DrataVia.Library.Setting.SettingsFactory
Imports DrataVia.Monitoring
Public Class ExecArchive
        Inherits LorvavexPeriodicTaskBase
#Region "Base Implementations"
#Region "Task Properties"
    Protected Overrides ReadOnly Property TaskName As String
        Get
            Return "Items Archiving"
        End Get
    End Property

    Public Overrides ReadOnly Property TaskOrder As Integer
        Get
            Return 200
        End Get
    End Property

    Private _StartTime As TimeSpan?
    ''' <summary>
    ''' The first read stores 02:00 when nothing was set, so later reads return the same value. A
    ''' value passed to the setter replaces it.
    ''' </summary>
    Protected Overrides Property StartTime As TimeSpan?
        Get
            If Not _StartTime.HasValue OrElse _StartTime Is Nothing Then
                _StartTime = New TimeSpan(02, 0, 0)
            End If
            Return _StartTime
        End Get
        Set(value As TimeSpan?)
            _StartTime = value
        End Set
    End Property

    Private _EndTime As TimeSpan?
    Protected Overrides Property EndTime As TimeSpan?
        Get
            If Not _EndTime.HasValue OrElse _EndTime Is Nothing Then
                _EndTime = New TimeSpan(03, 0, 0)
            End If
            Return _EndTime
        End Get
        Set(value As TimeSpan?)
            _EndTime = value
        End Set
    End Property

    Private _ExecDelay As TimeSpan?
    ''' <summary>
    ''' Runs are one day apart unless the setter supplies another delay.
    ''' </summary>
    Protected Overrides Property ExecDelay As TimeSpan?
        Get
            If Not _ExecDelay.HasValue OrElse _ExecDelay Is Nothing Then
                _ExecDelay = New TimeSpan(1, 0, 0, 0)    '1 day
            End If
            Return _ExecDelay
        End Get
        Set(value As TimeSpan?)
            _ExecDelay = value
        End Set
    End Property

    Private _IsDisabled As Boolean?
    Protected Overrides Property IsDisabled As Boolean
        Get
            If Not _IsDisabled.HasValue Then
                ' The task is disabled unless the setting is true. The value is read once and
                ' cached in the field, so a later change to the setting only takes effect through
                ' the setter or a new instance.
                _IsDisabled = Not Library.Settings.GetSetting(Of Boolean)("Lorvavex.ArchiveItems", False)
            End If
            Return _IsDisabled.Value
        End Get
        Set(value As Boolean)
            _IsDisabled = value
        End Set
    End Property
#End Region
#End Region
#Region "Task Implementation"

    ''' <summary>
    ''' The result of the archiving call is returned unchanged to the base task.
    ''' </summary>
    Protected Overrides Function ProcessItem() As Boolean
        Return Manager.ExecutaArquivamento(AddressOf Me.Log)
    End Function

#End Region
End Class
