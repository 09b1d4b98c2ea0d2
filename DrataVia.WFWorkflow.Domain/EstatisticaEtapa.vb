' Builds timing statistics for a workflow item from its user-level history log, then stores and
' queries per-stage statistic rows. MontaEstatisticas groups history entries by stage item, takes
' the earliest and latest recording time of each group as start and end, and computes wall-clock
' minutes with CalculaPrazoTotal and working-time minutes with CalculaPrazoReal. Each group
' becomes a stage statistic, saved through EstatisticaEtapa.Create. The working minutes of the
' saved stages are summed into one process-level row. The EstatisticaEtapa module builds
' data-mapper filters on process id, end date, stage and item to read those rows back.
Imports DrataVia.DataMapper.DBContext, DrataVia.DataMapper.Filter, DrataVia.DataMapper.Sort, DrataVia.DataMapper.Expressions
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Interfaces
Imports DrataVia.DataMapper
Imports DrataVia.WFWorkflow.DataAccess
Imports DrataVia.WFWorkflow.DataAccess.DAOProcessos
Imports DrataVia.Library
Imports DrataVia.ValdaRex.ValueObjects
Imports DrataVia.ValdaRex.PortalCore
Imports DrataVia.WFWorkflow.Objects.ValueObjects
Imports DrataVia.WFWorkflow.Objects.Constantes

''' <summary>
''' Class for calculation of statistics on running processes
''' </summary>
Public Module Estatistica

    Private Structure ExecInfo
        Public UserId As Integer
        Public UserName As String
        Public EtapaId As Integer
        Public Inicial As Nullable(Of Date)
        Public Final As Nullable(Of Date)
    End Structure

    ''' <summary>
    ''' Calculate and store statistics for a running process
    ''' </summary>
    Public Sub MontaEstatisticas(itemProcessoInfo As Objects.Interfaces.IWItemProcesso, Optional gravarEstatisticaEtapa As Boolean = True)
        ' Every failure is reported as a monitoring event and never rethrown, so callers cannot
        ' tell whether anything was written; stage rows created before a later failure stay
        ' stored.
        Try
            'Retrieve process execution timing
            Dim itemHistoryCol = HistoricoItem.List(itemProcessoInfo.Item.Id, -1, -1, -1, itemProcessoInfo.ProcessoId, False, HistoryLogLevel.User)

            ' An item with no active history, either empty or Nothing, falls back to the finalized
            ' history; if that also returns Nothing, the grouping query throws and the catch
            ' reports it.
            If itemHistoryCol Is Nothing OrElse itemHistoryCol.Count = 0 Then
                itemHistoryCol = HistoricoFinalizado.List(itemProcessoInfo.Item.Id, -1, -1, -1, itemProcessoInfo.ProcessoId, HistoryLogLevel.User)
            End If

            'Fetch execution information by Etapa
            Dim etapaExecInfo = (From h In itemHistoryCol Where h.EtapaItemId > 0
                                 Group h By h.EtapaItemId Into g = Group
                                 Select New With {.EtapaItemId = g(0).EtapaItemId,
                                                  .EtapaId = g.Max(Function(p) p.EtapaId),
                                                  .StartDate = g.Min(Function(p) p.Gravacao),
                                                  .EndDate = g.Max(Function(p) p.Gravacao),
                                                  .UserId = g.Last.UsrExecutor,
                                                  .PrazoTotal = CalculaPrazoTotal(.StartDate.Value, .EndDate.Value),
                                                  .PrazoReal = CalculaPrazoReal(itemProcessoInfo.ProcessoId, .EtapaId, itemProcessoInfo.Localidade, .StartDate.Value, .EndDate.Value)}).ToArray

            ' Process info is fetched once and shared by every stage row and by the process row.
            Dim procInfo = Processo.GetInfo(itemProcessoInfo.ProcessoId)

            'Map the execution info to an EstatisticaEtapa object
            Dim estatisticasEtapa As Objects.EstatisticaEtapa() = (From t In etapaExecInfo Select New Objects.EstatisticaEtapa With {
                                                           .Etapa = EtapaProcesso.GetInfo(t.EtapaId, Nothing),
                                                           .Executor = t.UserId,
                                                           .NomeExecutor = GetUserName(t.UserId),
                                                           .Fim = t.EndDate,
                                                           .Inicio = t.StartDate,
                                                           .ItemProcessoId = itemProcessoInfo.Id,
                                                           .PrazoFull = t.PrazoTotal,
                                                           .PrazoReal = t.PrazoReal,
                                                           .Processo = procInfo}).ToArray

            'Calculate totals
            Dim endDate As Nullable(Of Date) = Nothing
            ' Accumulates working minutes of the included stages; becomes the process row's
            ' PrazoReal.
            Dim realTime As Double = 0

            ' Stages whose executor resolves to "N/A" (user id 0 or an unknown user) are neither
            ' saved nor counted in the total.
            For Each s As Objects.EstatisticaEtapa In From s1 In estatisticasEtapa Where s1.NomeExecutor <> "N/A" Select s1
                If endDate Is Nothing Then
                    endDate = s.Fim
                End If
                ' For example, two included stages of 120 and 45 working minutes give a process
                ' PrazoReal of 165.
                realTime += s.PrazoReal

                'store stat row
                If gravarEstatisticaEtapa Then
                    ' With gravarEstatisticaEtapa False, stage rows are only computed for the
                    ' total, but the process row below is still written.
                    EstatisticaEtapa.Create(s)
                End If
            Next

            ' Inicio and Fim are assigned before PrazoFull in the same initializer, which reads
            ' them back; if the item's DataFim or DataInicio is Nothing, .Value throws and only
            ' the monitoring event results.
            EstatisticaProcesso.Create(New Objects.EstatisticaProcesso With {
                                       .Fim = itemProcessoInfo.DataFim,
                                       .Inicio = itemProcessoInfo.DataInicio.Value,
                                       .ItemProcessoId = itemProcessoInfo.Id,
                                       .PrazoFull = CalculaPrazoTotal(.Inicio.Value, .Fim.Value),
                                       .PrazoReal = realTime,
                                       .Processo = procInfo,
                                       .Solicitante = itemProcessoInfo.Item.UsuOwner,
                                       .NomeSolicitante = GetUserName(itemProcessoInfo.Item.UsuOwner)})
        Catch ex As Exception

            ' The full exception text is sent under a fixed source name and error code, with no
            ' extra payload.
            Monitoring.Events.Raise(Monitoring.EventTypes.Error,
            "WFWorkflow.Stats.Calculation",
            ex.ToString(),
            Monitoring.EventCodes.WFWorkflowErrorCalculatingStats,
            Nothing)
        End Try

    End Sub

    ''' <summary>
    ''' Returns "N/A" both for id 0 and for ids the user manager cannot resolve; MontaEstatisticas
    ''' relies on that exact string to drop stages.
    ''' </summary>
    Public Function GetUserName(userId As Integer) As String
        'vai buscar o nome do executor
        If userId = 0 Then
            Return "N/A"

        Else
            Dim userInfo = AccessManagement.AdvancedManagement.UserInfoManager.GetUser(userId)
            If Not userInfo Is Nothing Then
                Return userInfo.FullName
            Else
                Return "N/A"
            End If
        End If
    End Function

    ''' <summary>
    ''' Calculate elapsed real time between two dates ('Real' meaning excluding holidays, weekends and non-working hours)
    ''' </summary>
    Public Function CalculaPrazoReal(processoId As Integer, etapaId As Integer, locationId As Integer, startDate As Date, endDate As Date) As Double
        ' The calculator is keyed by process, stage and location, and BaseDate anchors the
        ' measurement at startDate so ElapsedTime covers startDate to endDate.
        Dim calculadoraPrazos As New CalcPrazo(processoId, etapaId, locationId, Nothing) With {
            .BaseDate = startDate
        }
        ' Converted to minutes so it shares the unit of CalculaPrazoTotal and can be summed with
        ' other stages.
        Return calculadoraPrazos.ElapsedTime(endDate).Time.TotalMinutes
    End Function

    ''' <summary>
    ''' Calculate the total elapsed time between two dates
    ''' </summary>
    Public Function CalculaPrazoTotal(startDate As Date, endDate As Date) As Double
        ' Plain wall-clock difference, e.g. 09:00 to 10:30 gives 90; an end before the start gives
        ' a negative value.
        Return endDate.Subtract(startDate).TotalMinutes
    End Function

End Module

''' <summary>
''' Persists and queries per-stage statistic rows through the data mapper.
''' </summary>
Public Module EstatisticaEtapa
    ''' <summary>
    ''' Gravar estatísticas da etapa
    ''' </summary>
    Public Function Create(ByRef itemInfo As Objects.EstatisticaEtapa) As Integer

        'definir prazo
        If itemInfo.SLA Is Nothing Then
            ' Rows arriving without an SLA get the default before insertion; the change is made on
            ' the caller's object.
            itemInfo.SLA = EtapaSla.GetDefault
        End If

        ' The returned Id is read from itemInfo after AddItem, so it is whatever value AddItem
        ' leaves there.
        AddItem(itemInfo, Nothing)
        Return itemInfo.Id
    End Function

    Public Sub Update(ItemInfo As Objects.EstatisticaEtapa)
        ' Unlike Create, no default SLA is applied before writing.
        UpdateItem(ItemInfo, Nothing)
    End Sub

    ''' <summary>
    ''' Returns a list of EstatisticaEtapa
    ''' </summary>
    Public Function List(processIds As Collections.Generic.List(Of Integer), startDate As Nullable(Of Date), endDate As Nullable(Of Date)) As Collections.Generic.IEnumerable(Of Objects.EstatisticaEtapa)

        ' The ids are copied into an ArrayList to build the IN filter; a Nothing list makes
        ' AddRange throw.
        Dim listOfProcs As New ArrayList

        listOfProcs.AddRange(processIds)

        Dim newFilter As DataMapper.DMPAttributes.FilterItem = Filter.CreateFilter(CreateInFilter("Processo.Id", listOfProcs, False))

        ' Both dates give an inclusive-style range on Fim, only a start gives Fim >= start, only
        ' an end gives Fim <= end, and neither adds no date condition.
        If startDate.HasValue And endDate.HasValue Then
            newFilter.AndFilter.Add(Filter.CreateFilter(CreateRangeFilter("Fim", startDate.Value, endDate.Value)))
        Else
            If startDate.HasValue Then
                newFilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("Fim", DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.GreaterOrEqual, startDate.Value, True)))
            Else
                If endDate.HasValue Then
                    newFilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("Fim", DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.LesserOrEqual, endDate.Value, True)))
                End If
            End If
        End If

        ' Cache type None makes each call read the stored rows rather than a cached list.
        Return (ListItems(Of Objects.EstatisticaEtapa)(CreateSortList("Processo.Nome", True), newFilter, Nothing, 0, 0, Nothing, True, CacheManagement.CacheType.None))

    End Function

    ''' <summary>
    ''' Returns a list of EstatisticaEtapa
    ''' </summary>
    Public Function List(processId As Integer, startDate As Nullable(Of Date), endDate As Nullable(Of Date), Optional etapaId As Integer = 0, Optional itemProcessoId As Integer = 0) As Collections.Generic.IEnumerable(Of Objects.EstatisticaEtapa)

        ' Same date rules as the multi-process overload, applied to a single process id.
        Dim newFilter As DataMapper.DMPAttributes.FilterItem = Filter.CreateFilter(Expressions.CreateFilter("Processo.Id", DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Equal, processId, True))

        If startDate.HasValue And endDate.HasValue Then
            newFilter.AndFilter.Add(Filter.CreateFilter(CreateRangeFilter("Fim", startDate.Value, endDate.Value)))
        Else
            If startDate.HasValue Then
                newFilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("Fim", DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.GreaterOrEqual, startDate.Value, True)))
            Else
                If endDate.HasValue Then
                    newFilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("Fim", DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.LesserOrEqual, endDate.Value, True)))
                End If
            End If
        End If

        ' Zero or negative stage or item ids add no condition; any given ones are ANDed with the
        ' process and date filters.
        If etapaId > 0 Then
            newFilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("Etapa.Id", DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Equal, etapaId, True)))
        End If

        If itemProcessoId > 0 Then
            newFilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("ItemProcessoId", DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Equal, itemProcessoId, True)))
        End If

        Return (ListItems(Of Objects.EstatisticaEtapa)(CreateSortList("Processo.Nome", True), newFilter, Nothing, 0, 0, Nothing, True, CacheManagement.CacheType.None))

    End Function

    Public Function GetItemEtapa(etapaItemId As Integer) As Objects.EstatisticaEtapa


        ' Looks up statistic rows by stage item id, sorted on Id.
        Dim newFilter As DataMapper.DMPAttributes.FilterItem = Filter.CreateFilter(Expressions.CreateFilter("ItemEtapaId", DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Equal, etapaItemId, True))

        Dim returnValue = ListItems(Of Objects.EstatisticaEtapa)(CreateSortList("Id", False), newFilter, Nothing, 0, 0, Nothing, True, CacheManagement.CacheType.None)

        'Devolver primeiro valor
        If Not returnValue Is Nothing AndAlso returnValue.Count > 0 Then
            ' When several rows match, only the first under that Id sort is returned; no match
            ' gives Nothing.
            Return returnValue(0)
        Else
            Return Nothing
        End If
    End Function

End Module
