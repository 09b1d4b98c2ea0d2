' Receives a row from the wpr_CountPendingOverTime procedure, called with a @USER parameter. The
' row holds a user's pending counts grouped by due period: overdue, today, this week and this
' month, plus items of their own.
Imports DrataVia.DataMapper.DMPAttributes

Namespace Pendencies
<Serializable>
<DMPProcedureClass("WFWorkflow", "wpr_CountPendingOverTime", "@USER")>
Public Class SLAPendenciesOverTimeCounters

    <DMPIdProperty("ID", 0, True)>
    Private Property UserId As Integer

    <DMPProperty("OVERDUE")>
    Public Overridable Property Overdue As Integer

    <DMPProperty("DUE_TODAY")>
    Public Overridable Property DueToday As Integer

    <DMPProperty("DUE_WEEK")>
    Public Overridable Property DueThisWeek As Integer

    <DMPProperty("DUE_MONTH")>
    Public Overridable Property DueThisMonth As Integer

    <DMPProperty("MINE")>
    Public Overridable Property Mine As Integer


    <DMPProperty("PENDING_OVER_WEEK")>
    Public Overridable Property PendingOverWeek As Integer

End Class

End Namespace
