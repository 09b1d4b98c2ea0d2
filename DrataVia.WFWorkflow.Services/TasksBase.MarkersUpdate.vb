' Periodic task that refreshes marker data through Listagens.Markers.UpdateMarkersData, at an
' interval supplied by the markers settings. Start time, end time and disabling are left to the
' base task.
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Services.Listagens
Imports WFMarkers = DrataVia.WFWorkflow.Domain.Markers
Public Class MarkersUpdate
    Inherits LorvavexPeriodicTaskBase
#Region "Base Implementations"
#Region "Task Properties"
    Protected Overrides ReadOnly Property TaskName As String
        Get
            Return "Markers Update"
        End Get
    End Property

    Public Overrides ReadOnly Property TaskOrder As Integer
        Get
            Return 20
        End Get
    End Property

    Private _ExecDelay As TimeSpan?
    Protected Overrides Property ExecDelay As TimeSpan?
        Get
            If Not _ExecDelay.HasValue OrElse _ExecDelay Is Nothing Then
                ' Taken from the markers settings on first read, then kept in the field.
                _ExecDelay = WFMarkers.Settings.ServiceUpdateTimespan()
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
        ' The result of the update is passed back to the base task as is.
        Return Listagens.Markers.UpdateMarkersData()
    End Function

#End Region

End Class
