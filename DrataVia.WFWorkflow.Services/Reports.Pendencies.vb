' Exposes a user's SLA pendency reports, per-SLA counters and over-time counters, by forwarding
' straight to the domain Pendencies module.
Imports pe = DrataVia.WFWorkflow.Domain.Pendencies
Imports peo = DrataVia.WFWorkflow.Objects.Pendencies

Public Module Pendencies

    Public Function ListBySLA(ByVal user As Integer) As IEnumerable(Of peo.SLAPendencyCounters)
        Return pe.ListBySLA(user)
    End Function
    Public Function CountOverTime(ByVal user As Integer) As peo.SLAPendenciesOverTimeCounters
        Return pe.CountOverTime(user)
    End Function
End Module
