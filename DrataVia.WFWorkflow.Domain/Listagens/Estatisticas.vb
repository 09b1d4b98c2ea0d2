' Builds workflow duration statistics by loading process or stage records for an optional date
' range and grouping them in memory with LINQ. Processos groups by process, Etapas groups by stage
' within one process, and EtapasDetail groups by executor within one stage. Each group yields a
' count, the average, maximum and minimum of the full and real durations (converted through
' GetTimeSpan), the latest end time, and an SLA summary from CalcSLAs. The reported user is chosen
' by an ObterMaiorSolicitante overload, and a Nothing list from the loader makes each public
' function return Nothing.
Imports System.Linq.Dynamic.Core
Imports DrataVia.Library
Imports DrataVia.DataMapper
Imports DrataVia.WFWorkflow.Objects

Namespace Listagens

    Public Module Estatisticas
        ''' <summary>
        ''' Each group holds at least one record, so c.g(0) is always valid and supplies the process
        ''' id and name. LastExecution needs at least one non-null Fim in the group, because .Value
        ''' is read from the nullable maximum.
        ''' </summary>
        Public Function Processos(processoIds As List(Of Integer), inicio As Date?, fim As Date?) As IEnumerable(Of Objects.Estatisticas.Processos)
            Dim estatisticasProcesso = EstatisticaProcesso.List(processoIds, inicio, fim)
            If estatisticasProcesso Is Nothing Then Return Nothing

            ' The requester query filters the whole list by the group's process id, which selects
            ' the same records as the group. It runs twice, once for UserId and once for UserName.
            Dim ret = (From c In (From e In estatisticasProcesso
                           Group e By e.Processo.Id Into g = Group
                 )
                       Select New Objects.Estatisticas.Processos With {.Id = c.g(0).Processo.Id,
                                                                       .Name = c.g(0).Processo.Nome,
                                                                       .AverageFull = GetTimeSpan(c.g.Average(Function(p) p.PrazoFull)),
                                                                       .AverageReal = GetTimeSpan(c.g.Average(Function(p) p.PrazoReal)),
                                                                       .ItemsCount = c.g.Count,
                                                                       .MaxFull = GetTimeSpan(c.g.Max(Function(p) p.PrazoFull)),
                                                                       .MaxReal = GetTimeSpan(c.g.Max(Function(p) p.PrazoReal)),
                                                                       .MinFull = GetTimeSpan(c.g.Min(Function(p) p.PrazoFull)),
                                                                       .MinReal = GetTimeSpan(c.g.Min(Function(p) p.PrazoReal)),
                                                                       .UserId = ObterMaiorSolicitante(From s In estatisticasProcesso Where s.Processo.Id = c.g(0).Processo.Id).UserId,
                                                                       .UserName = ObterMaiorSolicitante(From s In estatisticasProcesso Where s.Processo.Id = c.g(0).Processo.Id).UserName,
                                                                       .LastExecution = c.g.Max(Function(item) item.Fim).Value,
                                                                       .SLAs = CalcSLAs((From s In c.g Select s.SLA).ToArray)
                          }).ToArray

            Return ret
        End Function
        ''' <summary>
        ''' Groups the records by process and requester name, then sorts the groups by their average
        ''' real duration, highest first, and keeps the first group. Because the sort is stable,
        ''' tied groups keep their first-appearance order. Empty input gives Nothing. UserId comes
        ''' from the first record of the winning group.
        ''' </summary>
        Private Function ObterMaiorSolicitante(estatisticasProcesso As IEnumerable(Of Objects.EstatisticaProcesso)) As Objects.Estatisticas.Processos
            Return (From c In (From e In estatisticasProcesso
                               Group e By e.Processo.Id, e.NomeSolicitante Into g = Group
                 )
                    Order By c.g.Average(Function(p) p.PrazoReal) Descending
                    Select New Objects.Estatisticas.Processos With
                           {.UserId = c.g(0).Solicitante,
                            .UserName = c.g(0).NomeSolicitante}).ToArray.FirstOrDefault()
        End Function
        ''' <summary>
        ''' Works like the process overload, but groups by executor name and returns the executor of
        ''' the stage group with the highest average real duration.
        ''' </summary>
        Private Function ObterMaiorSolicitante(estatisticasEtapa As IEnumerable(Of Objects.EstatisticaEtapa)) As Objects.Estatisticas.Etapa
            Return (From c In (From e In estatisticasEtapa
                               Group e By e.Processo.Id, e.NomeExecutor Into g = Group
                 )
                    Order By c.g.Average(Function(p) p.PrazoReal) Descending
                    Select New Objects.Estatisticas.Etapa With
                           {.UserId = c.g(0).Executor,
                            .UserName = c.g(0).NomeExecutor}).ToArray.FirstOrDefault()
        End Function
        ''' <summary>
        ''' Treats the value as minutes. The whole part becomes minutes and the fraction becomes
        ''' seconds, truncated. For example, 90.75 gives 90 min and 45 s, which TimeSpan normalizes
        ''' to 1:30:45. Negative values are clamped to zero first, so Int never rounds below zero.
        ''' </summary>
        Private Function GetTimeSpan(minuteValue As Double) As TimeSpan
            If minuteValue < 0 Then minuteValue = 0
            Dim min = Int(minuteValue)
            Dim sec = Int((minuteValue - min) * 60)

            Return New TimeSpan(0, CInt(min), CInt(sec))
        End Function
        ''' <summary>
        ''' Uses the same statistics as Processos but groups stage records by stage id. Each row
        ''' also carries the id and name of the process taken from the group's first record.
        ''' </summary>
        Public Function Etapas(processoId As Integer, inicio As Date?, fim As Date?) As IEnumerable(Of Objects.Estatisticas.Etapa)
            Dim estatisticasEtapa = EstatisticaEtapa.List(processoId, inicio, fim, 0, 0)
            If estatisticasEtapa Is Nothing Then Return Nothing

            Dim ret = (From c In (From e In estatisticasEtapa
                           Group e By e.Etapa.Id Into g = Group
                 )
                       Select New Objects.Estatisticas.Etapa With {.Id = c.g(0).Etapa.Id,
                                                                   .ProcessId = c.g(0).Processo.Id,
                                                                   .AverageFull = GetTimeSpan(c.g.Average(Function(p) p.PrazoFull)),
                                                                   .AverageReal = GetTimeSpan(c.g.Average(Function(p) p.PrazoReal)),
                                                                   .ItemsCount = c.g.Count,
                                                                   .MaxFull = GetTimeSpan(c.g.Max(Function(p) p.PrazoFull)),
                                                                   .MaxReal = GetTimeSpan(c.g.Max(Function(p) p.PrazoReal)),
                                                                   .MinFull = GetTimeSpan(c.g.Min(Function(p) p.PrazoFull)),
                                                                   .MinReal = GetTimeSpan(c.g.Min(Function(p) p.PrazoReal)),
                                                                   .Name = c.g(0).Etapa.Nome,
                                                                   .ProcessoName = c.g(0).Processo.Nome,
                                                                   .UserId = ObterMaiorSolicitante(From s In estatisticasEtapa Where s.Processo.Id = processoId AndAlso s.Etapa.Id = c.g(0).Etapa.Id).UserId,
                                                                   .UserName = ObterMaiorSolicitante(From s In estatisticasEtapa Where s.Processo.Id = processoId AndAlso s.Etapa.Id = c.g(0).Etapa.Id).UserName,
                                                                   .LastExecution = c.g.Max(Function(item) item.Fim).Value,
                                                              .SLAs = CalcSLAs((From s In c.g Select s.SLA).ToArray)
                          }).ToArray

            Return ret
        End Function
        ''' <summary>
        ''' Compares each entry's Ordem with the lowest Ordem of the SLA levels that have GeraAtraso
        ''' set. Entries below that threshold count as on time, and PercentOK is that count divided
        ''' by all entries, formatted with two decimals by the current culture. For example, with a
        ''' threshold of 3 and orders 1, 2, 3 and 4, the result is 2/4, shown as 50.00%.
        ''' </summary>
        Public Function CalcSLAs(slas() As Objects.EtapaSla) As Objects.FormattedValues.SLAInfo
            Dim slaList = EtapaSla.List()
            ' If no level has GeraAtraso set, FirstOrDefault returns 0. Then only entries with a
            ' negative Ordem count as on time.
            Dim last = (From s In slaList Where s.GeraAtraso Order By s.Ordem Select s.Ordem).FirstOrDefault()
            Return New Objects.FormattedValues.SLAInfo With {
                        .IDs = (From s In slas Select s.Id).ToArray(),
                        .PercentOK = (CType((Aggregate s In slas Where s.Ordem < last Into Count()), Double) / slas.Length).ToString("P2")}
        End Function
        ''' <summary>
        ''' Returns one row per executor of the given stage. Both Id and UserId carry the executor,
        ''' and both Name and UserName carry the executor's name.
        ''' </summary>
        Public Function EtapasDetail(processoId As Integer, EtapaId As Integer, inicio As Date?, Fim As Date?) As IEnumerable(Of Objects.Estatisticas.EtapaDetalhe)
            Dim estatisticasEtapa = EstatisticaEtapa.List(processoId, inicio, Fim, 0, 0)
            If estatisticasEtapa Is Nothing Then Return Nothing

            ' Filtering on EtapaId before grouping means every group has the same stage. The
            ' grouping key therefore splits the records by executor only.
            Dim ret = (From c In (From e In estatisticasEtapa
                                  Where e.Etapa.Id = EtapaId
                           Group e By e.Etapa.Id, e.Executor Into g = Group
                 )
                       Select New Objects.Estatisticas.EtapaDetalhe With {.StageId = c.g(0).Etapa.Id,
                                                                          .AverageFull = GetTimeSpan(c.g.Average(Function(p) p.PrazoFull)),
                                                                          .AverageReal = GetTimeSpan(c.g.Average(Function(p) p.PrazoReal)),
                                                                          .ItemsCount = c.g.Count,
                                                                          .MaxFull = GetTimeSpan(c.g.Max(Function(p) p.PrazoFull)),
                                                                          .MaxReal = GetTimeSpan(c.g.Max(Function(p) p.PrazoReal)),
                                                                          .MinFull = GetTimeSpan(c.g.Min(Function(p) p.PrazoFull)),
                                                                          .MinReal = GetTimeSpan(c.g.Min(Function(p) p.PrazoReal)),
                                                                          .StageName = c.g(0).Etapa.Nome,
                                                                          .Id = c.g(0).Executor,
                                                                          .Name = c.g(0).NomeExecutor,
                                                                          .UserId = c.g(0).Executor,
                                                                          .UserName = c.g(0).NomeExecutor,
                                                                          .LastExecution = c.g.Max(Function(item) item.Fim).Value,
                                                                           .SLAs = CalcSLAs((From s In c.g Select s.SLA).ToArray)
                                                                         }).ToArray

            Return ret
        End Function
    End Module
End Namespace
