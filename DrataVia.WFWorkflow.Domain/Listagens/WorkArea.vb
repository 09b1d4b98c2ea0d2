' Builds the work area list for the inbox, my items or observers. LoadItems picks the source by
' ListType and maps each row into a Listagem.Item, adding the priority title, cached user names,
' inbox decisions and marker values. It then filters, sorts and can collapse the list to one entry
' per ItemProcessoId. List pages that full list, Count uses the source's own count unless
' NeedsMemoryFilter says the in-memory steps could change it, and ListGroupValues counts the same
' full list into tiles. Each call reloads from the source, and nothing is kept between calls.
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.AreadeTrabalho
Imports DrataVia.WFWorkflow.Objects.Constantes
Imports DrataVia.WFWorkflow.Objects.Interfaces

Namespace Listagens
    ''' <summary>
    ''' Listagem da área de trabalho: lê as linhas da caixa de entrada, dos meus itens ou dos
    ''' observadores, monta os itens da lista, aplica os filtros em memória (campo, marcador,
    ''' busca), agrupa por item quando pedido, ordena e pagina.
    ''' </summary>
    Public Module WorkArea

        ''' <summary>
        ''' A marker filter is a "MARKER" entry in FilterFields; its value may be blank (unmarked
        ''' items).
        ''' </summary>
        Public Function HasMakerFilters(parameters As ListParameters) As Boolean
            ' Only the key's presence is checked, so a MARKER entry with any value, blank
            ' included, sends Count down the in-memory path.
            Return parameters IsNot Nothing AndAlso parameters.FilterFields IsNot Nothing AndAlso parameters.FilterFields.ContainsKey("MARKER")
        End Function

        Public Function List(parameters As ListParameters) As IEnumerable(Of Listagem.Item)
            Dim items = LoadItems(parameters)
            ' A MaximumRows of 0 or less turns paging off, so StartRowIndex is ignored and the
            ' whole list comes back. For example, StartRowIndex 20 with MaximumRows 10 gives items
            ' 21 to 30 in sorted order.
            If parameters.MaximumRows > 0 Then
                Return items.Skip(parameters.StartRowIndex).Take(parameters.MaximumRows).ToList
            End If
            Return items
        End Function

        ''' <summary>
        ''' Without grouping, marker, field or search filters the source list's own count is used.
        ''' </summary>
        Public Function Count(parameters As ListParameters) As Integer
            ' The source counts do not apply grouping, marker or field filters, or deep search.
            ' When any of these is active, the list is loaded and counted after filtering, so
            ' Count agrees with what List pages through.
            If Not NeedsMemoryFilter(parameters) Then
                Select Case parameters.ListType
                    Case ListType.INBOX
                        Return CaixadeEntrada.Count(parameters)
                    Case ListType.MYITEMS
                        Return MeusProcessos.Count(parameters)
                    Case ListType.OBSERVERS
                        Return Observadores.Count(parameters)
                    Case Else
                        ' An unknown list type counts 0, which matches LoadItems returning an
                        ' empty list for it.
                        Return 0
                End Select
            End If
            Return LoadItems(parameters).Count
        End Function

        ''' <summary>
        ''' Tiles over the whole list: "PROCESS" per process, and "SLAPROCESS"/"SLASTEP" per SLA
        ''' level (items counted by their process or step SLA), with the SLA color.
        ''' </summary>
        Public Function ListGroupValues(parameters As ListParameters, groupByProcess As Boolean, groupByProcessSLA As Boolean, groupByStepSLA As Boolean) As IEnumerable(Of Listagem.ItemAgrupador)
            Dim items = LoadItems(parameters)
            Dim result As New List(Of Listagem.ItemAgrupador)

            ' The grouping key is both id and name, so one process id whose rows carry two
            ' different names gives two tiles.
            If groupByProcess Then
                result.AddRange(From i In items
                                Group By i.IdProcesso, i.NomeProcesso Into Total = Count()
                                Select New Listagem.ItemAgrupador("PROCESS", NomeProcesso, IdProcesso.ToString, Total, String.Empty))
            End If

            If groupByProcessSLA OrElse groupByStepSLA Then
                ' Every SLA level gets a tile, even one with a total of 0. Items whose SLA id is
                ' not in this list are not counted in any tile.
                Dim slaList = EtapaSla.List()
                For Each sla In slaList
                    Dim slaId = sla.Id
                    If groupByProcessSLA Then result.Add(New Listagem.ItemAgrupador("SLAPROCESS", sla.Nome, slaId.ToString, items.Where(Function(i) i.SLAProcesso = slaId).Count, sla.Cor))
                    If groupByStepSLA Then result.Add(New Listagem.ItemAgrupador("SLASTEP", sla.Nome, slaId.ToString, items.Where(Function(i) i.SLAEtapa = slaId).Count, sla.Cor))
                Next
            End If

            Return result
        End Function

        Private Function NeedsMemoryFilter(parameters As ListParameters) As Boolean
            If parameters.GroupItems OrElse HasMakerFilters(parameters) Then Return True
            If parameters.FilterFields IsNot Nothing AndAlso parameters.FilterFields.ContainsKey("FIELD") Then Return True
            ' Search text forces the in-memory path only when the deep search setting is on, and
            ' that setting defaults to False. Otherwise the source count is used even while a
            ' search is typed.
            Return Library.Settings.GetSetting(Of Boolean)("Lorvavex.EnableDeepSearch", False) AndAlso Not String.IsNullOrWhiteSpace(parameters.SearchText)
        End Function

        ''' <summary>
        ''' The whole filtered and sorted list, before paging.
        ''' </summary>
        Private Function LoadItems(parameters As ListParameters) As List(Of Listagem.Item)
            Dim rows As IEnumerable(Of IWWorkAreaList)
            Select Case parameters.ListType
                Case ListType.INBOX
                    rows = CaixadeEntrada.List(parameters)
                Case ListType.MYITEMS
                    rows = MeusProcessos.List(parameters)
                Case ListType.OBSERVERS
                    rows = Observadores.List(parameters)
                Case Else
                    rows = Nothing
            End Select

            Dim items As New List(Of Listagem.Item)
            ' An unknown ListType leaves rows as Nothing, so the result is an empty list and no
            ' lookups run.
            If rows Is Nothing Then Return items

            Dim markerValues As Dictionary(Of Integer, String) = Nothing
            If Not String.IsNullOrWhiteSpace(parameters.LoadMarkerValues) Then
                markerValues = New Dictionary(Of Integer, String)
                ' A Nothing result is replaced by an empty array, so the loop runs zero times.
                ' When two values share an ItemWorkflowId, the later one overwrites the earlier,
                ' so the last returned value wins.
                For Each value In If(Markers.List.ListLastMakerValues(parameters.LoadMarkerValues, Nothing, Nothing, Nothing, parameters.AddFinished), New IWMarkerResult() {})
                    markerValues(value.ItemWorkflowId) = value.MarkerValue
                Next
            End If

            ' Priorities are read once per call. A PrioridadeInt with no matching Valor leaves
            ' Prioridade as Nothing.
            Dim prioridades = Prioridade.List()
            ' These per-call caches fetch each step's decisions and each user name only once. For
            ' example, 500 inbox rows spread over 3 steps cause 3 GetDecisoes calls.
            Dim decisoes As New Dictionary(Of Integer, Dictionary(Of Integer, String))
            Dim userNames As New Dictionary(Of Integer, String)

            For Each row In rows
                Dim item As New Listagem.Item With {
                    .ItemColor = row.ItemColor,
                    .ItemId = row.ItemId,
                    .EtapaId = row.EtapaId,
                    .NomeItem = row.NomeItem,
                    .NomeProcesso = row.NomeProcesso,
                    .IdProcesso = row.IdProcesso,
                    .ItemOrigem = row.ItemOrigem,
                    .ItemStatus = row.ItemStatus,
                    .StartDate = row.StartDate,
                    .StepStart = row.StepStart,
                    .PrioridadeInt = row.PrioridadeInt,
                    .Prioridade = prioridades.Where(Function(p) p.Valor = row.PrioridadeInt).Select(Function(p) p.Titulo).FirstOrDefault,
                    .NomeEtapa = row.NomeEtapa,
                    .MacroEtapa = row.MacroEtapa,
                    .UserPriority = row.UserPriority,
                    .EtapaItemId = row.EtapaItemId,
                    .ItemProcessoId = row.ItemProcessoId,
                    .ItemWorkflowId = row.ItemWorkflowId,
                    .Gerador = GetName(userNames, row.GeradorId),
                    .Responsavel = GetName(userNames, row.ResponsavelId),
                    .OwnerId = row.GeradorId,
                    .GestoresProcesso = row.GestoresProcesso,
                    .GestoresEtapa = row.GestoresEtapa,
                    .ReadOnly = row.ReadOnly,
                    .Finalizado = row.Finalizado,
                    .Param1 = row.Param1, .Param2 = row.Param2, .Param3 = row.Param3, .Param4 = row.Param4, .Param5 = row.Param5,
                    .Param6 = row.Param6, .Param7 = row.Param7, .Param8 = row.Param8, .Param9 = row.Param9, .Param10 = row.Param10,
                    .SLAProcesso = row.SLAIdProcesso,
                    .DeadlineProcesso = row.DeadlineProcesso,
                    .SLAEtapa = row.SLAIdEtapa,
                    .DeadlineEtapa = row.DeadlineEtapa}

                ' Decisions are only offered on the inbox, where the user acts on the step.
                If parameters.ListType = ListType.INBOX AndAlso row.EtapaId > 0 Then
                    If Not decisoes.ContainsKey(row.EtapaId) Then decisoes.Add(row.EtapaId, Tools.Listagens.GetDecisoes(row.EtapaId))
                    ' Items of the same step hold the same dictionary object, so changing it
                    ' through one item changes it for all of them.
                    item.Decisoes = decisoes(row.EtapaId)
                End If

                ' Items with no entry in markerValues keep MarkerValue at its default.
                If markerValues IsNot Nothing AndAlso markerValues.ContainsKey(row.ItemWorkflowId) Then
                    item.MarkerValue = markerValues(row.ItemWorkflowId)
                End If

                items.Add(item)
            Next

            ' Filtering comes before sorting, and grouping comes after it. Because of this order,
            ' the row chosen to stand for a grouped item depends on SortFields.
            Tools.Listagens.ApplyFilters(items, parameters)
            Tools.Listagens.SortList(items, parameters.SortFields, True)

            ' Grouped, an item shows once, on its first row in sort order.
            If parameters.GroupItems Then
                ' GroupBy yields groups in order of their first element, so the sorted order
                ' carries into the grouped list.
                items = items.GroupBy(Function(i) i.ItemProcessoId).Select(Function(g) g.First).ToList
            End If

            Return items
        End Function

        Private Function GetName(names As Dictionary(Of Integer, String), userId As Integer) As String
            ' Ids of 0 or less return an empty name without a lookup. For example, a GeradorId of
            ' 0 gives an empty Gerador.
            If userId <= 0 Then Return String.Empty
            ' Whatever the lookup returns is cached, so each id is looked up only once per
            ' LoadItems call.
            If Not names.ContainsKey(userId) Then names.Add(userId, Tools.Dados.GetUserName(userId))
            Return names(userId)
        End Function

    End Module
End Namespace
