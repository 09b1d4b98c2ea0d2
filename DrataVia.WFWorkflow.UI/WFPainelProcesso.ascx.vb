' Shows one workflow process's steps as proportional bars, two SLA pie charts (process and steps)
' and a per-user productivity list, and turns clicks on any of them into an ExibirLista event
' carrying the selected ids. The host calls PageLoad to register the chart-click scripts,
' InicializaPainel to set the chart panel's visibility, and then CarregarProcesso with a process
' id. CarregarProcesso stores the id in ViewState and fills the step list, then the charts and
' productivity list according to flags read from the ancestor WFPainel. Chart slices post back
' through a hidden field and updateButton, and each click handler calls ClearPageState before
' raising the event.
Imports Telerik.Web.UI
Imports Telerik.Web.UI.HtmlChart
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Listagem
Imports DrataVia.WFWorkflow.Services
Imports System.Linq
Imports DrataVia.AccessManagement.AdvancedManagement
Imports DrataVia.AccessManagement

Partial Public Class WFPainelProcesso
    Inherits System.Web.UI.UserControl

    <Serializable()>
    Friend Class EtapaConsolidada

        Friend Property Total As Integer
        Friend Property Largura As String
        Friend Property SLAs As SLAEtapaConsolidado()
        Friend Property IdEtapa As Integer
        Friend Property NomeEtapa As String

    End Class

    <Serializable()>
    Friend Class SLAEtapaConsolidado

        Friend Property Id As Integer
        Friend Property IdEtapa As Integer
        Friend Property Nome As String
        Friend Property Cor As String
        Friend Property Total As Integer
        Friend Property Largura As String

    End Class

    Private ReadOnly Property PanelControl As WFPainel
        Get
            ' Assumes this control sits exactly four levels below a WFPainel; if the nesting
            ' changes, the CType cast throws an InvalidCastException.
            Return CType(Me.Parent.Parent.Parent.Parent, WFPainel)
        End Get
    End Property

    Private ReadOnly Property ChartsControl As WFPainelCharts
        Get
            ' The direct parent must be a WFPainelCharts, or the cast throws.
            Return CType(Me.Parent, WFPainelCharts)
        End Get
    End Property

    ''' <summary>
    ''' This flag and the three below are read from the WFPainel on every access, so they always
    ''' reflect its current settings.
    ''' </summary>
    Private ReadOnly Property ShowProcessSLAs As Boolean
        Get
            Return Me.PanelControl.ShowProcessSLAs
        End Get
    End Property

    Private ReadOnly Property ShowStepsSLAs As Boolean
        Get
            Return Me.PanelControl.ShowStepsSLAs
        End Get
    End Property

    Private ReadOnly Property ShowPriority As Boolean
        Get
            Return Me.PanelControl.ShowPriority
        End Get
    End Property

    Private ReadOnly Property ShowProductivity As Boolean
        Get
            Return Me.PanelControl.ShowProductivity
        End Get
    End Property

    ''' <summary>
    ''' A non-zero value here takes precedence over the id passed to CarregarProcesso.
    ''' </summary>
    Private ReadOnly Property CurrentProcess As Integer
        Get
            Return Me.ChartsControl.CurrentProcess
        End Get
    End Property

    Private _processoId As Integer
    ''' <summary>
    ''' The backing field caches the id for the current request; while it is 0 the getter tries
    ''' ViewState again, so the id survives postbacks and 0 means no process is loaded.
    ''' </summary>
    Private Property ProcessoId As Integer
        Get
            If _processoId = 0 Then
                If Me.ViewState("processoid") Is Nothing Then
                    _processoId = 0
                Else
                    _processoId = CInt(Me.ViewState("processoid"))
                End If
            End If
            Return _processoId
        End Get
        Set(value As Integer)
            _processoId = value
            ' ViewState.Add replaces any existing value under the same key, so setting the id
            ' again simply overwrites it.
            Me.ViewState.Add("processoid", value)
        End Set
    End Property

    Public ReadOnly Property ItemsAttached As String
        Get
            Return MngGlossary.GetText("attitems")
        End Get
    End Property

    Public ReadOnly Property ItemsNotAttached As String
        Get
            Return MngGlossary.GetText("notattitems")
        End Get
    End Property

    Friend Event ExibirSumario As EventHandler
    Friend Event ExibirLista As EventHandler(Of ExibirListaEventArgs)

    ''' <summary>
    ''' Must run on each request so the click functions exist before the charts render; they are
    ''' keyed by the control ID, so several instances on one page get distinct names and repeated
    ''' registration is ignored.
    ''' </summary>
    Public Sub PageLoad()
        Me.InicializaScriptsProcesso()
        Me.InicializaScriptsEtapa()
    End Sub

    Private Sub InicializaScriptsProcesso()

        Dim script As New Text.StringBuilder
        script.AppendFormat("function ProcessClicked{0}(sender, args)", Me.ID)
        script.AppendLine("{")
        ' Writes 'PR:' plus the clicked slice's SLACommand into the hidden field, e.g. 'PR:7',
        ' which updateButton_Click later splits on its three-character prefix.
        script.AppendFormat("$(""#{0}"").val('PR:' + args.get_dataItem().SLACommand);", Me.updValue.ClientID)
        ' Posts back as if updateButton had been clicked, so updateButton_Click handles the chart
        ' click on the server.
        script.AppendFormat("__doPostBack('{0}','');", Me.updateButton.UniqueID)
        script.AppendLine("}")
        Me.Page.ClientScript.RegisterClientScriptBlock(Me.Page.GetType(), String.Format("ProcessClickItem{0}", Me.ID), script.ToString, True)

    End Sub

    Private Sub InicializaScriptsEtapa()

        Dim script As New Text.StringBuilder
        script.AppendFormat("function StepClicked{0}(sender, args)", Me.ID)
        script.AppendLine("{")
        script.AppendFormat("$(""#{0}"").val('ST:' + args.get_dataItem().SLACommand);", Me.updValue.ClientID)
        script.AppendFormat("__doPostBack('{0}','');", Me.updateButton.UniqueID)
        script.AppendLine("}")
        Me.Page.ClientScript.RegisterClientScriptBlock(Me.Page.GetType(), String.Format("StepClickItem{0}", Me.ID), script.ToString, True)

    End Sub

    Friend Sub InicializaPainel()

        ' With both SLA flags off, the chart panel stays hidden and no label text is set.
        If Not Me.ShowProcessSLAs AndAlso Not Me.ShowStepsSLAs Then
            Me.pnCharts.Visible = False
            Exit Sub
        End If

        Me.pnCharts.Visible = True
        Me.lblSla.Text = MngGlossary.GetText("msgsla")

    End Sub

    Friend Sub CarregarProcesso(ByVal idProcesso As Integer)

        If Me.CurrentProcess <> 0 Then
            idProcesso = Me.CurrentProcess
        End If

        Dim processoInfo As Objects.Processo = Services.Processo.GetInfo(idProcesso)
        ' An unknown process leaves the stored ProcessoId and all panels unchanged.
        If processoInfo Is Nothing OrElse processoInfo.Id = 0 Then
            Exit Sub
        End If
        Me.ProcessoId = idProcesso

        ' Charts start hidden, and BindSLAProcessos or BindSLAEtapas show them again only when
        ' they have data.
        Me.pnCharts.Visible = False
        Me.pnlEtapas.Visible = True

        ' Charts and productivity are loaded only when the step list has items; otherwise the
        ' steps panel is hidden, but the title is still set.
        If Me.PreparaListagemEtapas() Then
            If Me.ShowProcessSLAs Then
                Me.BindSLAProcessos()
            End If
            If Me.ShowStepsSLAs Then
                Me.BindSLAEtapas()
            End If
            If Me.ShowProductivity Then
                Me.PreparaListagemProdutividade()
            End If
        Else
            Me.pnlEtapas.Visible = False
        End If

        Me.lblTitle.Text = String.Format(MngGlossary.GetText("titleProcessDetails"), processoInfo.Nome)
    End Sub

    Private Function PreparaListagemEtapas() As Boolean

        Dim items As IEnumerable(Of PainelControle) = Listagens.PainelControle.ListEtapasUser(Me.ProcessoId)

        If items Is Nothing OrElse items.Count = 0 Then
            Return False
        End If

        Me.etapasPager.DataSource = items
        ' PageCount is read after DataSource is assigned, so it reflects the new list.
        Me.etapasTotalPages.Text = MngGlossary.GetText("pagingof") & " " & Me.etapasPager.PageCount

        If Me.etapasPager.PageCount <= 1 Then
            Me.pnlPagerEtapas.Visible = False
        Else
            Me.pnlPagerEtapas.Visible = True
        End If

        Me.BindSteps()

        Return True

    End Function

    Private Sub BindSteps()

        Me.rptItemsProcess.DataSource = Me.etapasPager.PageDataItems

        Me.CalculateWidths()

        Me.rptItemsProcess.DataBind()

    End Sub

    Private Sub CalculateWidths()

        ' The maximum is taken over the whole data source rather than the current page, so bar
        ' lengths stay comparable from page to page.
        Dim maxValue As Integer = (From p In Me.etapasPager.DataSource Select CType(p, PainelControle)).Max(Function(p) p.ItemCount)
        Dim currentWidth As Double

        For Each item As PainelControle In Me.etapasPager.PageDataItems

            ' Bars scale so the largest item gets 85 and none gets less than 10; e.g. with a max
            ' of 200, an item of 50 gives 25 × 0.85 = 21.25, and an item of 5 gives 2.125, which
            ' is raised to 10.
            currentWidth = If(maxValue > 0, item.ItemCount / maxValue * 100, 0.0)
            currentWidth = currentWidth * 0.85
            If currentWidth < 10 Then
                currentWidth = 10
            End If

            ' The invariant culture keeps a '.' decimal separator regardless of the request
            ' culture, e.g. "21.25".
            item.ItemWidth = currentWidth.ToString(System.Globalization.CultureInfo.InvariantCulture)

            Dim sla = (From p In item.SLAItems Select p).Sum(Function(p) p.ItemCount)

            For Each slaItem As PainelSLASummary In item.SLAItems

                ' Each SLA slice width is its share of the step's SLA total; e.g. 3 of 12 items
                ' gives 25.
                currentWidth = slaItem.ItemCount / sla * 100
                slaItem.SLAWidth = currentWidth.ToString(System.Globalization.CultureInfo.InvariantCulture)

            Next

        Next

    End Sub

    ''' <summary>
    ''' Fills each step row with its item count and binds the nested repeater to that step's SLA
    ''' breakdown.
    ''' </summary>
    Private Sub rptItensProcesso_ItemDataBound(sender As Object, e As System.Web.UI.WebControls.RepeaterItemEventArgs) Handles rptItemsProcess.ItemDataBound

        If e.Item.ItemType = ListItemType.Header OrElse e.Item.ItemType = ListItemType.Footer Then
            Exit Sub
        End If

        Dim item As PainelControle = CType(e.Item.DataItem, PainelControle)

        Dim stepTotal As LinkButton = CType(e.Item.FindControl("lnkDetalhes"), LinkButton)
        stepTotal.Text = item.ItemCount.ToString

        Dim rptSLAs As Repeater = CType(e.Item.FindControl("rptStepSLAs"), Repeater)
        rptSLAs.DataSource = item.SLAItems
        rptSLAs.DataBind()

    End Sub

    Private Sub BindSLAProcessos()

        ' The query takes a list of process ids; here it holds only the current one.
        Dim items As IEnumerable(Of PainelSLASummary) = Listagens.PainelControle.GetSLAProcesso(New List(Of Integer)({Me.ProcessoId}))

        If items Is Nothing OrElse items.Count = 0 Then
            Exit Sub
        End If

        Me.chtSLAProcessos.ChartTitle.Text = MngGlossary.GetText("procs")
        ' Existing series are cleared so that rebinding does not stack a second pie on the chart.
        Me.chtSLAProcessos.PlotArea.Series.Clear()

        Me.chtSLAProcessos.Legend.Appearance.Visible = True
        Me.chtSLAProcessos.Legend.Appearance.Position = ChartLegendPosition.Right

        Dim serie As New PieSeries
        ' The field names refer to properties of PainelSLASummary: SLAStatus names the legend
        ' entry, SLAColor colours the slice, ItemCount sizes it, and SLAChartTooltip fills the
        ' tooltip.
        serie.NameField = "SLAStatus"
        serie.LabelsAppearance.Visible = False
        serie.TooltipsAppearance.ClientTemplate = "#=dataItem.SLAChartTooltip#"
        serie.ColorField = "SLAColor"
        serie.DataFieldY = "ItemCount"
        Me.chtSLAProcessos.PlotArea.Series.Add(serie)

        Me.chtSLAProcessos.DataSource = items
        Me.chtSLAProcessos.DataBind()
        Me.chtSLAProcessos.Visible = True

        ' The handler name matches the function registered in InicializaScriptsProcesso, since
        ' both use the same ID suffix.
        Me.chtSLAProcessos.OnClientSeriesClicked = String.Format("ProcessClicked{0}", Me.ID)

        Me.pnCharts.Visible = True

    End Sub

    Private Sub BindSLAEtapas()

        ' Series are cleared here before the empty check, so an empty result leaves this chart
        ' with no series, whereas the process chart keeps its previous series in that case.
        Me.chtSLAEtapas.PlotArea.Series.Clear()

        Dim items As IEnumerable(Of PainelSLASummary) = Listagens.PainelControle.GetSLAEtapas(New List(Of Integer)({Me.ProcessoId}))

        If items Is Nothing OrElse items.Count = 0 Then
            Exit Sub
        End If

        Me.chtSLAEtapas.ChartTitle.Text = MngGlossary.GetText("wfsteps")

        Me.chtSLAEtapas.Legend.Appearance.Visible = True
        Me.chtSLAEtapas.Legend.Appearance.Position = ChartLegendPosition.Right

        Dim serie As New PieSeries
        serie.NameField = "SLAStatus"
        serie.LabelsAppearance.Visible = False
        serie.TooltipsAppearance.ClientTemplate = "#=dataItem.SLAChartTooltip#"
        serie.ColorField = "SLAColor"
        serie.DataFieldY = "ItemCount"
        Me.chtSLAEtapas.PlotArea.Series.Add(serie)

        Me.chtSLAEtapas.DataSource = items
        Me.chtSLAEtapas.DataBind()
        Me.chtSLAEtapas.Visible = True

        ' Points to the function registered in InicializaScriptsEtapa, whose 'ST:' prefix routes
        ' the click to SLAEtapaId.
        Me.chtSLAEtapas.OnClientSeriesClicked = String.Format("StepClicked{0}", Me.ID)

        Me.pnCharts.Visible = True

    End Sub

    ''' <summary>
    ''' Rebinds only the newly selected page; CalculateWidths runs again for its items.
    ''' </summary>
    Protected Sub etapasPager_PageChanged(sender As Object, e As EventArgs) Handles etapasPager.PageChanged

        Me.BindSteps()

    End Sub

    Private Sub ClearPageState()

        ' Copies the id into the field before its ViewState key is removed, so the handlers can
        ' still put it in the event arguments during this request.
        Me._processoId = Me.ProcessoId
        Me.ViewState.Remove("processoid")
        Me.ViewState.Remove("etapasprocesso")
        Me.ViewState.Remove("slaitens")
        Me.ViewState.Remove("slaetapas")

    End Sub

    Protected Sub EtapaSla_Click(sender As Object, e As EventArgs)
        Me.ClearPageState()
        ' CommandArgument has the form "etapaId|slaEtapaId", e.g. "12|3"; a missing part or a
        ' non-numeric part makes CInt or the index throw.
        Dim commands As String() = CType(sender, LinkButton).CommandArgument.Split(CType("|", Char))
        Dim etapaId As Integer = CInt(commands(0))
        Dim slaEtapaId As Integer = CInt(commands(1))
        RaiseEvent ExibirLista(Me, New ExibirListaEventArgs With {.ProcessoId = Me.ProcessoId, .EtapaId = etapaId, .SLAEtapaId = slaEtapaId, .Referrer = "PROCESS"})
    End Sub

    Protected Sub Etapa_Click(sender As Object, e As EventArgs)
        Me.ClearPageState()
        ' Here CommandArgument holds only the step id.
        Dim etapaId As Integer = CInt(CType(sender, LinkButton).CommandArgument)
        RaiseEvent ExibirLista(Me, New ExibirListaEventArgs With {.ProcessoId = Me.ProcessoId, .EtapaId = etapaId, .Referrer = "PROCESS"})
    End Sub

    Private Sub updateButton_Click(sender As Object, e As EventArgs) Handles updateButton.Click

        Me.ClearPageState()
        ' "PR:7" raises the event with SLAItemId 7 and "ST:7" with SLAEtapaId 7; any other value
        ' raises nothing.
        If Me.updValue.Value.StartsWith("PR:") Then
            RaiseEvent ExibirLista(Me, New ExibirListaEventArgs With {.ProcessoId = Me.ProcessoId, .SLAItemId = CInt(Me.updValue.Value.Substring(3)), .Referrer = "PROCESS"})
        ElseIf Me.updValue.Value.StartsWith("ST:") Then
            RaiseEvent ExibirLista(Me, New ExibirListaEventArgs With {.ProcessoId = Me.ProcessoId, .SLAEtapaId = CInt(Me.updValue.Value.Substring(3)), .Referrer = "PROCESS"})
        End If

        ' Clearing the field keeps a later postback from repeating this selection.
        Me.updValue.Value = String.Empty

    End Sub


#Region " Produtividade "

    ''' <summary>
    ''' capturará o máximo de itens de usuário para definir
    ''' a largura das barras de porcentagem
    ''' </summary>
    Private _MaxUserItems As Integer
    ''' <summary>
    ''' Caches the largest ItemCount across all users, not only the current page; a result of 0 is
    ''' not cached and is recomputed on each call.
    ''' </summary>
    Private ReadOnly Property MaxUserItems As Integer
        Get
            If Me._MaxUserItems > 0 Then
                Return Me._MaxUserItems
            End If

            Dim userItems As IEnumerable(Of PainelUsers) = From p In Me.RightWebPager.DataSource Select CType(p, PainelUsers)
            Me._MaxUserItems = userItems.Max(Function(p) p.ItemCount)

            Return Me._MaxUserItems
        End Get
    End Property


    Private Sub PreparaListagemProdutividade()

        Dim itemsUsers As IEnumerable(Of PainelUsers) = Listagens.PainelControle.ListItensUser(Me.ProcessoId)
        ' An empty or null user list hides the productivity panel entirely.
        If Not itemsUsers Is Nothing AndAlso itemsUsers.Any Then
            Me.pnProdutividade.Visible = True
            Me.lblProductivity.Text = MngGlossary.GetText("productivity")
            Me.RightWebPager.DataSource = itemsUsers
            Me.lblRightTotalPages.Text = MngGlossary.GetText("pagingof") & " " & Me.RightWebPager.PageCount
            If Me.RightWebPager.PageCount <= 1 Then
                Me.pnlPagerProdutividade.Visible = False
            Else
                Me.pnlPagerProdutividade.Visible = True
            End If

            BindProdutividade()

        Else
            Me.pnProdutividade.Visible = False
        End If

    End Sub

    Private Sub BindProdutividade()

        Me.rptProdutividade.DataSource = Me.RightWebPager.PageDataItems()
        Me.rptProdutividade.DataBind()

    End Sub

    ''' <summary>
    ''' Returns a CSS percentage relative to the busiest user; e.g. with a max of 40, a value of 10
    ''' gives "25%", and a max of 0 gives "0%".
    ''' </summary>
    Protected Function CalcProductivityBarWidth(value As Integer) As String

        Dim barWidth As Double = 0
        If Me.MaxUserItems > 0 Then
            barWidth = value / Me.MaxUserItems * 100
        End If

        Return barWidth.ToString(System.Globalization.CultureInfo.InvariantCulture) & "%"

    End Function

    Private Sub rptProdutividade_ItemCommand(source As Object, e As System.Web.UI.WebControls.RepeaterCommandEventArgs) Handles rptProdutividade.ItemCommand

        ' Commands must start with GetProductivity; a "tyAtt" suffix selects attached users,
        ' "tyNAtt" not-attached users, and any other suffix selects all users.
        If Not e.CommandName.StartsWith("GetProductivity") Then
            Exit Sub
        End If

        ' The current user's id is sent as both the process manager and the step manager, while
        ' CommandArgument carries the user whose items are to be listed.
        Dim userId As Integer = UserInfoManager.CurrentUser.Id
        Me.ClearPageState()
        Dim userType As ExibirListaEventArgs.UserType = ExibirListaEventArgs.UserType.All

        If e.CommandName.EndsWith("tyAtt") Then
            userType = ExibirListaEventArgs.UserType.Attached
        ElseIf e.CommandName.EndsWith("tyNAtt") Then
            userType = ExibirListaEventArgs.UserType.NotAttached
        End If

        RaiseEvent ExibirLista(Me, New ExibirListaEventArgs With {.UserId = CInt(e.CommandArgument), .SelUser = userType, .Referrer = "PROCESS", .ProcessoId = Me.ProcessoId, .GestorProcessoId = userId, .GestorEtapaId = userId})
    End Sub

#End Region


End Class
