' Serializable summary row that joins process-level and step-level panel data. It keeps separate
' SLA id, name, color and order fields for the process and for the step, plus a list type, a
' manager flag, the latest step start and an on-time percentage. Unlike the process rows, it
' carries no DataMapper attributes and implements no interface.
Namespace Listagem

<Serializable()>
Public Class PainelControleResumo
    Public Property ItemKey() As String
    Public Property ListType() As String
    Public Property IsProcessManager() As Boolean

    Public Property ProcessId() As Integer
    Public Property ProcessName() As String
    Public Property ProcessManagers() As String
    Public Property StepId() As Integer
    Public Property StepName() As String
    Public Property StepManagers() As String

    Public Property ProcessSLAId() As Integer
    Public Property ProcessSLAName() As String
    Public Property ProcessSLAColor() As String
    Public Property ProcessSLAOrder() As Integer

    Public Property StepSLAId() As Integer
    Public Property StepSLAName() As String
    Public Property StepSLAColor() As String
    Public Property StepSLAOrder() As Integer

    Public Property LastCreated() As Date
    Public Property LastStepStart() As Date
    Public Property OnTimePCT() As Double

    Public Property ItemsCount() As Integer
    Public Property PendenciesCount() As Integer

    ''' <summary>
    ''' Equal when ItemKey matches; the step, SLA and count fields play no part.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        Return Me.ItemKey = DirectCast(obj, PainelControleResumo).ItemKey
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return Me.ItemKey.GetHashCode
    End Function

End Class

End Namespace
