' Two thin queries for SLA pendency counters of one user, each passing the user id as @USER with
' CacheType.None so results are never served from cache.
Imports DrataVia.DataMapper
Imports DrataVia.Library.CacheManagement
Imports DrataVia.WFWorkflow.Objects
Module Pendencies
    Public Function ListBySLA(user As Integer) As IEnumerable(Of DrataVia.WFWorkflow.Objects.Pendencies.SLAPendencyCounters)
        Return DBContext.ListProcedure(Of DrataVia.WFWorkflow.Objects.Pendencies.SLAPendencyCounters)(New Dictionary(Of String, Object) From {{"@USER", user}}, CacheType.None)
    End Function

    Public Function CountOverTime(user As Integer) As DrataVia.WFWorkflow.Objects.Pendencies.SLAPendenciesOverTimeCounters
        ' Only the first returned row is used; with no rows the result is the type's default.
        Return DBContext.ListProcedure(Of DrataVia.WFWorkflow.Objects.Pendencies.SLAPendenciesOverTimeCounters)(New Dictionary(Of String, Object) From {{"@USER", user}}, CacheType.None).FirstOrDefault
    End Function

End Module
