' Describes one SLA band for a chart. The constructor sets its command, name, item count and
' color. Width is left for callers to set.
Namespace Listagem
<Serializable>
Public Class PainelSLASummary
    Public Property SLACommand As String
    Public Property SLAName As String
    Public Property ItemCount As Integer
    Public Property SLAColor As String
    Public Property SLAWidth As String

    Public ReadOnly Property SLAChartTooltip As String
        Get
            ' A band named "Late" with a count of 4 gives "Late: 4".
            Return String.Format("{0}: {1}", SLAName, ItemCount)
        End Get
    End Property

    Public Sub New(slaCommand As String,
                   slaName As String,
                   itemCount As Integer,
                   slaColor As String)

        _SLACommand = slaCommand
        _SLAName = slaName
        _ItemCount = itemCount
        _SLAColor = slaColor
    End Sub
End Class
End Namespace
