' Builds the grouping tiles of a work area from a set of workflow items and binds them to
' repeaters: by process, by process SLA, by step SLA, by a configured field and by a configured
' marker. Each grouping is shown only when its ItemConfig setting asks for it, and tile totals are
' counted from the items passed in. Process, field and marker tiles pass through AjustaListagem,
' which keeps the first tile set seen per category in TilesNames. Later, narrower item sets
' therefore still show those tiles, with a total of zero where they have no items. LimpaListagem
' drops a category from that state and clears its filter.
Imports System.Linq.Dynamic.Core
Imports System.Web
Imports System.Web.Mvc
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Telerik.Web.UI
Imports DrataVia.API
Imports DrataVia.Library
Imports DrataVia.Monitoring
Imports DrataVia.ServerControls
Imports DrataVia.ValdaRex.BaseModules.UI
Imports DrataVia.ValdaRex.UI.HTMLUtil
Imports DrataVia.WFWorkflow.Domain
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Listagem
Imports DrataVia.WFWorkflow.Services

Partial Public Class WFAreaTrabalho
    Inherits ModuleFactory

    Protected WithEvents rptSLAProc As Repeater 'Agrupamento por situação de SLA para o cabeçalho de etapa
    Protected WithEvents rptProcessos As Repeater 'Agrupamento por Processo
    Protected WithEvents rptSLAStep As Repeater 'Agrupamento por situação de SLA para  a etapa solicitada
    ''' <summary>
    ''' Tiles for the property named in ItemConfig.AgruparCampo; rptMarker holds tiles for the
    ''' marker named in ItemConfig.AgruparMarcador.
    ''' </summary>
    Protected WithEvents rptFields As Repeater
    Protected WithEvents rptMarker As Repeater

    ''' <summary>
    ''' Any exception stops the remaining groupings and is only logged, so repeaters bound before
    ''' the failure keep their new data.
    ''' </summary>
    Private Sub InicializaAgrupamentos(dataItems As IEnumerable(Of Item))
        Try
            If dataItems Is Nothing Then Return

            Dim EtapaId As Integer

            'agrupamento de processo
            If ItemConfig.FiltrarProcesso Then
                ' When FiltrarProcesso is set, the process tiles are hidden whatever
                ' AgruparProcesso says.
                rptProcessos.Visible = False
            Else
                rptProcessos.Visible = ItemConfig.AgruparProcesso
                If (ItemConfig.AgruparProcesso) Then

                    ' Grouping on both name and id keeps two processes with the same name as
                    ' separate tiles; TotalItens is the item count of each pair.
                    Dim distinctProcess = From f In dataItems
                                          Order By f.NomeProcesso
                                          Group By NomeProcesso = f.NomeProcesso, ProcessoId = f.IdProcesso Into TotalItens = Count()
                    Dim processos = (From b In distinctProcess
                                     Select New ItemAgrupador("PROCESS",
                                                              b.NomeProcesso,
                                                              b.ProcessoId.ToString(),
                                                              b.TotalItens,
                                                              String.Empty)).ToList()

                    AjustaListagem("PROCESS", processos)

                    ' AjustaListagem may have replaced processos through ByRef, so the sort by
                    ' name is applied after it and any stored order is not kept.
                    rptProcessos.DataSource = (From f In processos Select f).OrderBy(Function(f) f.Nome)
                    rptProcessos.DataBind()
                End If
            End If

            Dim slaProc As IEnumerable(Of EtapaSla) = Nothing
            rptSLAProc.Visible = ItemConfig.AgruparSLAProcesso
            If ItemConfig.AgruparSLAProcesso Then
                slaProc = Services.Processo.Configuration.SLA.List
                If slaProc.Any() Then EtapaId = slaProc.First().Id
                ' Tiles are built per configured SLA entry, not per item, so an SLA with no items
                ' still gets a tile. They carry category FIELD and skip AjustaListagem. The query
                ' is lazy and runs at DataBind.
                Dim rptlSla = (From itm In slaProc Select GetItemAgrupador(itm.Id.ToString(), dataItems, "SlaProcessoId", False))

                rptSLAProc.DataSource = rptlSla
                rptSLAProc.DataBind()
            End If

            rptSLAStep.Visible = ItemConfig.AgruparSLAEtapa
            If ItemConfig.AgruparSLAEtapa Then
                ' Reuses the SLA list when the process SLA grouping already loaded it.
                If slaProc Is Nothing Then slaProc = Services.Processo.Configuration.SLA.List()
                If slaProc.Any() Then EtapaId = slaProc.First().Id
                Dim rptSLAStepLst = (From itm In slaProc Select GetItemAgrupador(itm.Id.ToString(), dataItems, "SlaEtapaStatus", False))
                rptSLAStep.DataSource = rptSLAStepLst
                rptSLAStep.DataBind()
            End If

            rptFields.Visible = Not String.IsNullOrWhiteSpace(ItemConfig.AgruparCampo)
            If rptFields.Visible Then
                Dim campoAgrupamento As String = ItemConfig.AgruparCampo
                ' Grouping by step name is done on EtapaId, and names are resolved per id in
                ' GetItemAgrupador, so two steps sharing a name stay separate tiles.
                If ItemConfig.AgruparCampo.Equals("nomeetapa", StringComparison.InvariantCultureIgnoreCase) Then
                    campoAgrupamento = "EtapaId"
                End If

                ' System.Linq.Dynamic.Core groups by the property named at run time and yields
                ' each distinct key, which becomes the tile id passed to GetItemAgrupador.
                Dim fields = (From s In dataItems.AsQueryable().GroupBy(campoAgrupamento, "it").Select("it.Key").Distinct()
                              Select GetItemAgrupador(s,
                                                       dataItems,
                                                       campoAgrupamento,
                                                       ItemConfig.AgruparCampo.Equals("nomeetapa", StringComparison.InvariantCultureIgnoreCase))).ToList()
                AjustaListagem("FIELD", fields)

                rptFields.DataSource = (From f In fields Select f).OrderBy(Function(f) f.Nome)
                rptFields.DataBind()
            End If

            rptMarker.Visible = Not String.IsNullOrWhiteSpace(ItemConfig.AgruparMarcador)
            If rptMarker.Visible Then
                Dim lstMarkers As List(Of String) = Services.Configuration.Marker.ListValues(ItemConfig.AgruparMarcador).ToList()

                If lstMarkers Is Nothing Then
                    lstMarkers = New List(Of String)
                End If

                ' N/A is appended after the configured values, and only when CountMarkers finds
                ' items for it.
                If CountMarkers(dataItems, "N/A") > 0 Then
                    lstMarkers.Add("N/A")
                End If

                ' Each marker value is both the name and the id of its tile.
                Dim markers = (From marker In lstMarkers Select New ItemAgrupador("MARKER", marker, marker, CountMarkers(dataItems, marker), String.Empty)).ToList()
                AjustaListagem("MARKER", markers)

                rptMarker.DataSource = (From f In markers Select f).OrderBy(Function(f) f.Nome)
                rptMarker.DataBind()
            End If

        Catch ex As Exception
            Monitoring.Events.Raise(EventTypes.Exception, "WFAreaTrabalho.InicializaBusca", ex.Message.ToString, EventCodes.BusinessException, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a FIELD tile whose total is CountbyProperty over campoAgrupamento matching itemId.
    ''' With isStepName, the name comes from the step configuration and falls back to N/A when
    ''' GetInfo returns Nothing; otherwise the id itself is the name.
    ''' </summary>
    Private Function GetItemAgrupador(itemId As String, dataItems As IEnumerable(Of Item), campoAgrupamento As String, isStepName As Boolean) As ItemAgrupador
        If isStepName Then
            Dim etapaName = "N/A"

            Dim etapa = Services.Processo.Configuration.Etapa.GetInfo(itemId)

            If (Not etapa Is Nothing) Then etapaName = etapa.Nome

            Return New ItemAgrupador("FIELD",
                                      etapaName,
                                      itemId,
                                      CountbyProperty(dataItems, campoAgrupamento, itemId),
                                      String.Empty)
        Else
            Return New ItemAgrupador("FIELD",
                                     itemId,
                                     itemId,
                                     CountbyProperty(dataItems, campoAgrupamento, itemId),
                                     String.Empty)
        End If
    End Function

    ''' <summary>
    ''' Reconciles a freshly built tile list with TilesNames. With no stored state, or none for this
    ''' category, the list is stored as given. Otherwise the caller's list is replaced by the stored
    ''' tiles of that category. Each stored tile found in listagem takes the current item with the
    ''' same category and id, each stored tile not found is kept with Total set to 0, and current
    ''' tiles that were never stored are dropped. Example: stored A and B, current A with 2, gives A
    ''' with 2 and B with 0.
    ''' </summary>
    Private Sub AjustaListagem(ByVal categoria As String, ByRef listagem As List(Of ItemAgrupador))
        'AJUSTA LISTAGEM DE DADOS DE ACORDO COM OS FILTROS REALIZADOS
        If TilesNames Is Nothing Then
            TilesNames = New List(Of ItemAgrupador)
            For Each itm In listagem
                TilesNames.Add(itm)
            Next
        Else
            If Not TilesNames.Where(Function(w) w.Categoria = categoria).Any() Then
                For Each itm In listagem
                    TilesNames.Add(itm)
                Next
            Else
                Dim itemNames = New List(Of ItemAgrupador)

                For Each item In TilesNames.Where(Function(w) w.Categoria = categoria)
                    If listagem.Contains(item) Then
                        itemNames.Add((From i In listagem Where i.Categoria = item.Categoria And i.Id = item.Id).FirstOrDefault)
                    Else
                        item.Total = 0
                        itemNames.Add(item)
                    End If
                Next

                listagem = itemNames
            End If
        End If
    End Sub

    Private Sub LimpaListagem(categoria As String)
        If Not TilesNames Is Nothing AndAlso TilesNames.Where(Function(w) w.Categoria = categoria).Any() Then
            ' The tiles are copied to an array first so that removing them from TilesNames does
            ' not alter the sequence being iterated. SetFilter is called with Nothing once per
            ' removed tile, and the next AjustaListagem call for this category stores a fresh
            ' list.
            Dim itens As ItemAgrupador() = TilesNames.Where(Function(c) c.Categoria = categoria).ToArray()
            For Each itm As ItemAgrupador In itens
                TilesNames.Remove(itm)
                SetFilter(categoria, Nothing)
            Next
        End If
    End Sub

End Class
