' Statistics facade that forwards to Domain.Listagens.Estatisticas. It gives per-process figures
' for a set of process ids, per-step figures for one process, and details for one step. The
' nullable start and end dates are passed on unchanged, so Nothing leaves that bound to the
' domain.
Imports DrataVia.WFWorkflow.Objects.Estatisticas
Imports DrataVia.WFWorkflow.Domain.Listagens

Namespace Listagens

Public Module Estatisticas
    Public Function Processos(processoIds As List(Of Integer), inicio? As DateTime, fim? As DateTime) As IEnumerable(Of Objects.Estatisticas.Processos)
        Return Domain.Listagens.Estatisticas.Processos(processoIds, inicio, fim)
    End Function

    Public Function Etapas(processoId As Integer, inicio? As DateTime, fim? As DateTime) As IEnumerable(Of Objects.Estatisticas.Etapa)
        Return Domain.Listagens.Estatisticas.Etapas(processoId, inicio, fim)
    End Function

    Public Function EtapasDetail(processoId As Integer, EtapaId As Integer, inicio? As DateTime, Fim? As DateTime) As IEnumerable(Of Objects.Estatisticas.EtapaDetalhe)
        Return Domain.Listagens.Estatisticas.EtapasDetail(processoId, EtapaId, inicio, Fim)
    End Function

End Module

End Namespace
