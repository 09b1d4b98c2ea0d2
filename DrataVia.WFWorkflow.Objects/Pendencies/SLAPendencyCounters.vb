' Declares, through DataMapper attributes, rows from the WFWorkflow procedure
' wpr_CountPendingBySLA, called with @USER, as per-SLA pending counters.
Imports DrataVia.DataMapper.DMPAttributes

Namespace Pendencies
<Serializable>
<DMPProcedureClass("WFWorkflow", "wpr_CountPendingBySLA", "@USER")>
Public Class SLAPendencyCounters

    ''' <summary>
    ''' The ID column lands in a private property, while the public Id holds SLA_ID instead.
    ''' </summary>
    <DMPIdProperty("ID", 0, True)>
    Private Property CounterId As Integer

    <DMPProperty("TYPE")>
    Public Overridable Property CounterType As String

    <DMPProperty("SLA_ID")>
    Public Overridable Property Id As Integer

    <DMPProperty("SLA_NAME")>
    Public Overridable Property Name As String

    <DMPProperty("SLA_COLOR")>
    Public Overridable Property Color As String

    <DMPProperty("TOTAL")>
    Public Overridable Property Total As Integer

    ''' <summary>
    ''' Percent has no column mapping; code outside the procedure result sets it.
    ''' </summary>
    Public Overridable Property Percent As Decimal

End Class
End Namespace
