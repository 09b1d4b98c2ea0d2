' Builds and exports the work-area history grid, and sets up the list-type tiles and grouping
' repeaters of a workflow work area module. BindListHistorico turns the current filter into a list
' of workflow items, fetches the history rows for each distinct workflow, and binds them unpaged
' to grdListagemHistorico. The export button rebinds that grid and then exports it to Excel, and
' any exported cell that parses as a date is reformatted. InicializaTiposListagem sets tile
' visibility from ItemConfig, counts items per list type with one shared filter object, and
' highlights the tile matching CurrentItemType.
Imports System.Collections.Generic
Imports System.Web
Imports System.Web.Mvc
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls
Imports Telerik.Web.UI
Imports DrataVia.BaseProviders
Imports DrataVia.BaseProviders.Forms
Imports DrataVia.Monitoring
Imports DrataVia.Objects
Imports DrataVia.ServerControls
Imports DrataVia.ValdaRex.BaseModules.UI
Imports DrataVia.ValdaRex.Controls
Imports DrataVia.ValdaRex.PortalCore
Imports DrataVia.ValdaRex.ValueObjects
Imports DrataVia.WFWorkflow.Domain.ReportsAndViews
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.AreadeTrabalho
Imports DrataVia.WFWorkflow.Objects.Listagem
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.WFWorkflow.Services.Objects
Imports DrataVia.WFWorkflow.UI.Loglabel
Imports DrataVia.WFWorkflow.UI.WFProcessDefinition

Partial Public Class WFAreaTrabalho
    Inherits ModuleFactory

#Region "Eventos"
    ''' <summary>
    ''' Binds history for every item matching the filter, not just one page, because paging is
    ''' switched off before binding so that an export contains all rows. Any exception is reported
    ''' through Monitoring.Events instead of being rethrown.
    ''' </summary>
    Private Sub BindListHistorico()

        Try
            Dim filterParam = GetFilterParams(True)

            ' The data source is cleared first, so a failure before the new binding leaves no
            ' earlier data source attached to the grid.
            grdListagemHistorico.DataSource = Nothing

            'Ajustar colunas visíveis de acordo com o tipo de lista
            AdjustColumnProvidersVisibility(grdListagemHistorico, filterParam.ListType)

            'Executa contagem para número de registro
            Listagens.AreadeTrabalho.Count(filterParam)

            'Obter itens de acordo com os parametros
            Dim Items = Listagens.AreadeTrabalho.List(filterParam)

            ' When grouping by origin, the shared parentIds field collects each distinct origin id
            ' that differs from the item's own workflow id. This is computed from the ungrouped
            ' list, before Items is replaced by the result of GroupbyParents.
            If (ItemConfig.AgruparOrigem) Then
                parentIds = Items.Where(Function(i) i.itemOrigem <> i.itemWorkflowId).Select(Function(i) i.itemOrigem).Distinct()
                Items = GroupbyParents(Items)
            End If

            'Buscar histórico para processos listados
            Dim atruuids = Items.Select(Function(t) t.itemWorkflowId).Distinct

            ' One history query runs per distinct workflow id, so N distinct workflows mean N
            ' calls. Their rows are concatenated in the order the ids first appear in Items.
            Dim hstcees As New List(Of HistoricoCaixaEntrada)
            For Each auuid In atruuids
                ' Several listed items can share a workflow id, and only the first one's
                ' Finalizado and idProcesso are passed to the lookup. FirstOrDefault always finds
                ' a match here because auuid was taken from Items itself.
                Dim firstItem = Items.Where(Function(i) i.itemWorkflowId = auuid).Select(Function(i) i).FirstOrDefault()

                Dim hlist = Listagens.HistoricoCaixaEntrada.List(auuid, firstItem.Finalizado, firstItem.idProcesso, Objects.Constantes.HistoryLogLevel.NORMAL)
                hstcees.AddRange(hlist)
            Next

            ' Each known list type produces the history text and the list's glossary text joined
            ' by a hyphen, with spaces in the list text turned into hyphens. Any other list type
            ' uses the history text alone.
            Dim exportName As String = ""
            If filterParam.ListType = Objects.Constantes.ListType.INBOX Then
                exportName += String.Format("{0}-{1}", MngGlossary.GetText("history"), MngGlossary.GetText("zinbox").Replace(" ", "-"))
            ElseIf filterParam.ListType = Objects.Constantes.ListType.MYITEMS Then
                exportName += String.Format("{0}-{1}", MngGlossary.GetText("history"), MngGlossary.GetText("zmyitems").Replace(" ", "-"))
            ElseIf filterParam.ListType = Objects.Constantes.ListType.OUTLOOK Then
                exportName += String.Format("{0}-{1}", MngGlossary.GetText("history"), MngGlossary.GetText("zobservers").Replace(" ", "-"))
            Else
                exportName = MngGlossary.GetText("history")
            End If

            grdListagemHistorico.DataSource = hstcees
            grdListagemHistorico.AllowPaging = False
            grdListagemHistorico.AllowCustomPaging = False
            grdListagemHistorico.ExportSettings.FileName = exportName
            grdListagemHistorico.DataBind()

        Catch ex As Exception
            Monitoring.Events.Raise(EventTypes.Error, "WFAreaTrabalho.BindList", ex.Message.ToString, EventCodes.WFModulosSelect, Nothing)
        End Try
    End Sub
    ''' <summary>
    ''' The grid is rebound on every click so the export reflects the current filter. The export
    ''' uses the ExportSettings.FileName set during binding, and it is skipped when no rows came
    ''' back.
    ''' </summary>
    Private Sub btnexportHistory_Click(sender As Object, e As EventArgs) Handles btnexportHistory.Click
        BindListHistorico()

        If grdListagemHistorico.Items.Count > 0 Then
            grdListagemHistorico.MasterTableView.ExportToExcel()
        End If
    End Sub

    Private Sub grdListagemHistorico_ExcelExportCellFormatting(sender As Object, e As ExportCellFormattingEventArgs) Handles grdListagemHistorico.ExportCellFormatting
        ' Cells that are blank, whitespace only, or rendered as an &nbsp placeholder are left
        ' alone. A null Cell makes the ?. chain yield Nothing, so such a cell is skipped as well.
        If String.IsNullOrEmpty(e.Cell?.Text.Trim()) = False AndAlso Not e.Cell.Text.StartsWith("&nbsp") Then

            Dim celldate As DateTime
            ' Any text DateTime.TryParse accepts under the current culture is rewritten as
            ' year-month-day with a 24-hour clock and seconds. The mso-number-format style tells
            ' Excel to read the cell as a date.
            If DateTime.TryParse(e.Cell.Text, celldate) Then
                e.Cell.Style("mso-number-format") = "yyyy-MM-dd hh:mm:ss"
                e.Cell.Text = celldate.ToString("yyyy-MM-dd HH:mm:ss")
            End If
        End If
    End Sub

#End Region


#Region "Métodos de acesso a camada de Negócio"


    ''' <summary>
    ''' Realiza agrupamento de entidades e atribui em repeaters específicos
    ''' </summary>
    ''' <param name="dataItems">Items a serem agrupados</param>
    Private Sub InicializaAgrupamentos(dataItems As IEnumerable(Of ItemAgrupador))

        ' Each repeater is bound only when its grouping flag is on. It receives the items whose
        ' Category equals its tag (PROCESS, SLAPROCESS or SLASTEP), sorted by Nome, and a repeater
        ' whose flag is off is not rebound here.
        If ItemConfig.AgruparProcesso Then
            rptProcessos.DataSource = dataItems.Where(Function(f) f.Category = "PROCESS").Select(Function(f) f).OrderBy(Function(f) f.Nome)
            rptProcessos.DataBind()
        End If
        If ItemConfig.AgruparSLAProcesso Then
            rptSLAProc.DataSource = dataItems.Where(Function(f) f.Category = "SLAPROCESS").Select(Function(f) f).OrderBy(Function(f) f.Nome)
            rptSLAProc.DataBind()
        End If
        If ItemConfig.AgruparSLAEtapa Then
            rptSLAStep.DataSource = dataItems.Where(Function(f) f.Category = "SLASTEP").Select(Function(f) f).OrderBy(Function(f) f.Nome)
            rptSLAStep.DataBind()
        End If
    End Sub

#End Region

#Region "Métodos de Inicialização de componentes na tela"

    ''' <summary>
    ''' Inicializar tiles de tipos de listagem
    ''' </summary>
    Private Sub InicializaTiposListagem()

        ''Inicializa invisíveis e limpos
        inboxTile.Visible = ItemConfig.MostrarCaixaEntrada
        ' Count labels stay hidden until the counts are computed and written at the end of the
        ' method.
        lblInboxCount.Visible = False
        ResetTile(inboxTile)

        myItemsTile.Visible = ItemConfig.MostrarMeusItens
        lblMyItemsCount.Visible = False
        ResetTile(myItemsTile)

        outlookTile.Visible = ItemConfig.MostrarObservadores
        lblOutlookCount.Visible = False
        ResetTile(outlookTile)

        'Se há mais de 1 tile de lista ativa, mostra painel
        pnlListType.Visible = ShowTypeTiles()

        'Atualizar glossário para tradução das tabs
        lblInbox.Text = MngGlossary.GetText("zinbox")
        lblMyItems.Text = MngGlossary.GetText("zmyitems")
        lblOutlook.Text = MngGlossary.GetText("zobservers")
        inboxWM.Text = MngGlossary.GetText("list")
        myItemsWM.Text = MngGlossary.GetText("list")
        outlookWM.Text = MngGlossary.GetText("list")
        'Verificar se filtro de itens finalizados está ativo
        Dim showFinished = chkfinished.Checked OrElse chkFinished2.Checked

        ' The same filter object is reused with MaximumRows lifted, and only ListType changes
        ' between the three Count calls, so the counts differ solely by list type.
        Dim filterParam = GetFilterParams(False)
        filterParam.MaximumRows = Integer.MaxValue
        'Recontar, caso a configuração de visibilidade da tile tenha interferido na contagem
        filterParam.ListType = Objects.Constantes.ListType.INBOX
        Dim cInbox = Domain.Listagens.WorkArea.Count(filterParam)
        filterParam.ListType = Objects.Constantes.ListType.MYITEMS
        Dim cMyItems = Domain.Listagens.WorkArea.Count(filterParam)
        filterParam.ListType = Objects.Constantes.ListType.OUTLOOK
        Dim cOutlook = Domain.Listagens.WorkArea.Count(filterParam)
        'Atualizar o contador das tiles
        Select Case CurrentItemType
            ' INBOX hides finished items through a client script, while MYITEMS and OBSERVERS show
            ' them, and OBSERVERS maps to the outlook tile. Any other CurrentItemType selects no
            ' tile and registers no script.
            Case "INBOX"
                SelectTile(inboxTile)
                ' The script function name and key end with this control's ID, so several
                ' instances of the module on one page each register and call their own function.
                ScriptManager.RegisterStartupScript(pnlAreaTrabalho, GetType(String), "TOGGLEFINISHED" & Me.ID, $"HideFinished{ Me.ID}();", True)

            Case "MYITEMS"
                SelectTile(myItemsTile)
                ScriptManager.RegisterStartupScript(pnlAreaTrabalho, GetType(String), "TOGGLEFINISHED" & Me.ID, $"ShowFinished{ Me.ID}();", True)
            Case "OBSERVERS"
                SelectTile(outlookTile)
                ScriptManager.RegisterStartupScript(pnlAreaTrabalho, GetType(String), "TOGGLEFINISHED" & Me.ID, $"ShowFinished{ Me.ID}();", True)
        End Select

        ' Each count is wrapped in parentheses, so a count of 7 shows as "(7)".
        lblInboxCount.Visible = True
        lblInboxCount.Text = String.Format("({0})", cInbox)
        lblMyItemsCount.Visible = True
        lblMyItemsCount.Text = String.Format("({0})", cMyItems)
        lblOutlookCount.Visible = True
        lblOutlookCount.Text = String.Format("({0})", cOutlook)

    End Sub

    ''' <summary>
    ''' Any grouping option forces the tile panel visible. Otherwise the panel needs at least two
    ''' enabled tiles: only the inbox enabled gives 1 and returns False, while inbox plus observers
    ''' gives 2 and returns True.
    ''' </summary>
    Private Function ShowTypeTiles() As Boolean

        Return If(ItemConfig.AgruparProcesso OrElse
                ItemConfig.AgruparSLAProcesso OrElse
                ItemConfig.AgruparSLAEtapa OrElse
                Not String.IsNullOrWhiteSpace(ItemConfig.AgruparCampo) OrElse
                Not String.IsNullOrWhiteSpace(ItemConfig.AgruparMarcador), True, If(CountTypeTiles() < 2, False, True))

    End Function

    ''' <summary>
    ''' Counts the list-type tiles enabled in ItemConfig, giving a value from 0 to 3.
    ''' </summary>
    Private Function CountTypeTiles() As Integer
        Dim tilesCount As Integer = 0

        If ItemConfig.MostrarCaixaEntrada Then
            tilesCount += 1
        End If
        If ItemConfig.MostrarMeusItens Then
            tilesCount += 1
        End If
        If ItemConfig.MostrarObservadores Then
            tilesCount += 1
        End If
        Return tilesCount
    End Function

#End Region

End Class
