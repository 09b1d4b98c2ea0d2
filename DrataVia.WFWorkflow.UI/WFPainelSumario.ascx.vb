' Builds a summary dashboard with a paged list of processes drawn as bars, a paged list of
' per-user item counts, and two pie charts of SLA status, one for processes and one for steps.
' MontaPaineis reads the visibility flags from the WFPainel that hosts it and prepares the process
' list before the charts. The charts take their process ids from LeftWebPager.DataSource, which
' only PreparaListagemProcessos sets. A click on a pie slice runs a script registered by PageLoad,
' which stores a prefixed command in updValue and posts back through updateButton. That handler,
' like the repeater commands, turns the selection into an ExibirLista or ExibirProcesso event for
' the host to handle.
Imports Telerik.Web.UI
Imports Telerik.Web.UI.HtmlChart
Imports DrataVia.AccessManagement.AdvancedManagement
Imports DrataVia.WFWorkflow.Objects.Temporal
Imports DrataVia.WFWorkflow.Objects.Listagem
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.WFWorkflow.Services.MngGlossary
Imports System.Globalization
Imports System.Text

Partial Public Class WFPainelSumario
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Reaches the fourth ancestor in the control tree, so it depends on how the markup nests this
    ''' control; CType throws InvalidCastException if that ancestor is not a WFPainel.
    ''' </summary>
    Private ReadOnly Property PanelControl As WFPainel
        Get
            Return CType(Me.Parent.Parent.Parent.Parent, WFPainel)
        End Get
    End Property

    ''' <summary>
    ''' The direct parent must be a WFPainelCharts, which supplies the process filter.
    ''' </summary>
    Private ReadOnly Property ChartsControl As WFPainelCharts
        Get
            Return CType(Me.Parent, WFPainelCharts)
        End Get
    End Property

    Private ReadOnly Property ShowProductivity As Boolean
        Get
            Return PanelControl.ShowProductivity
        End Get
    End Property

    Private ReadOnly Property ShowProcessSLAs As Boolean
        Get
            Return PanelControl.ShowProcessSLAs
        End Get
    End Property

    Private ReadOnly Property ShowStepsSLAs As Boolean
        Get
            Return PanelControl.ShowStepsSLAs
        End Get
    End Property

    Private ReadOnly Property ShowProcesses As Boolean
        Get
            Return PanelControl.ShowProcesses
        End Get
    End Property

    Public ReadOnly Property ItemsAttached As String
        Get
            Return GetText("attitems")
        End Get
    End Property

    Public ReadOnly Property ItemsNotAttached As String
        Get
            Return GetText("notattitems")
        End Get
    End Property

    ''' <summary>
    ''' Zero means no process is selected and the process list is left unfiltered; any other value
    ''' filters both lists.
    ''' </summary>
    Private ReadOnly Property CurrentProcess As Integer
        Get
            Return ChartsControl.CurrentProcess
        End Get
    End Property

    ''' <summary>
    ''' Raised toward the hosting control to navigate to a process detail or a filtered item list.
    ''' </summary>
    Friend Event ExibirProcesso As EventHandler(Of ExibirProcessoEventArgs)
    Friend Event ExibirLista As EventHandler(Of ExibirListaEventArgs)

    ''' <summary>
    ''' Registers the JavaScript handlers that the charts name in OnClientSeriesClicked, so it must
    ''' run for chart clicks to reach the server.
    ''' </summary>
    Public Sub PageLoad()
        InicializaScriptsProcesso()

        InicializaScriptsEtapa()
    End Sub

    Friend Function InicializaPainel() As Boolean
        Return MontaPaineis()
    End Function

    ''' <summary>
    ''' Returns True when at least one section is enabled, even if that section then finds no data
    ''' and hides its own panel.
    ''' </summary>
    Friend Function MontaPaineis() As Boolean
        Dim painelMontado As Boolean = False
        If Not ShowProcesses Then
            pnProcessos.Visible = False
        Else
            PreparaListagemProcessos()

            painelMontado = True
        End If
        If Not ShowProductivity Then
            pnProdutividade.Visible = False
        Else
            PreparaListagemProdutividade()

            painelMontado = True
        End If
        If Not ShowProcessSLAs AndAlso Not ShowStepsSLAs Then
            pnCharts.Visible = False
        Else
            pnCharts.Visible = True
            lblSLA.Text = GetText("msgsla")

            ' isBound records whether any chart bound. The steps chart is bound whether or not the
            ' process chart succeeded, and the chart panel is hidden only when neither has data.
            Dim isBound As Boolean = False
            If ShowProcessSLAs Then
                isBound = BindSLAProcessos()
            End If
            If ShowStepsSLAs Then
                If Not isBound Then
                    isBound = BindSLAEtapas()
                Else
                    BindSLAEtapas()
                End If
            End If
            If Not isBound Then
                pnCharts.Visible = False
            End If

            painelMontado = True
        End If

        Return painelMontado
    End Function

    Private Sub InicializaScriptsProcesso()
        Dim script As New StringBuilder
        ' Suffixing the function name and the registration key with Me.ID keeps several instances
        ' of this control on one page from overwriting each other's handlers.
        script.AppendFormat("function ProcessClicked{0}(sender, args)", Me.ID)
        script.AppendLine("{")
        ' Writes "PR:" plus the clicked slice's SLACommand into the hidden field, for example
        ' "PR:7". Posting back with updateButton's UniqueID then runs updateButton_Click.
        script.AppendFormat("$(""#{0}"").val('PR:' + args.get_dataItem().SLACommand);", updValue.ClientID)
        script.AppendFormat("__doPostBack('{0}','');", updateButton.UniqueID)
        script.AppendLine("}")
        Me.Page.ClientScript.RegisterClientScriptBlock(Page.GetType, String.Format("ProcessClickItem{0}", Me.ID), script.ToString, True)
    End Sub

    Private Sub InicializaScriptsEtapa()
        Dim script As New StringBuilder
        script.AppendFormat("function StepClicked{0}(sender, args)", Me.ID)
        script.AppendLine("{")
        script.AppendFormat("$(""#{0}"").val('ST:' + args.get_dataItem().SLACommand);", updValue.ClientID)
        script.AppendFormat("__doPostBack('{0}','');", updateButton.UniqueID)
        script.AppendLine("}")
        Me.Page.ClientScript.RegisterClientScriptBlock(Page.GetType, String.Format("StepClickItem{0}", Me.ID), script.ToString, True)
    End Sub

#Region "Processos"

    Private _MaxProcessItems As Integer
    Private ReadOnly Property MaxProcessItems As Integer
        Get
            ' The largest ItemCount is cached after the first read, and a value of zero or less
            ' triggers a recount. It is read from the full DataSource, not just the current page,
            ' so bar lengths stay comparable across pages.
            If _MaxProcessItems <= 0 Then
                _MaxProcessItems = CInt(LeftWebPager.DataSource.Cast(Of Object)().Select(Function(p) CType(p, PainelControle)).Max(Function(p) p.ItemCount).ToString())

            End If

            Return _MaxProcessItems
        End Get
    End Property

    Private Sub PreparaListagemProcessos()

        Dim processos() As PainelControle = Listagens.PainelControle.ListProcessosUser().ToArray()
        If processos IsNot Nothing AndAlso processos.Count > 0 Then
            ' Keeps the selected process and its negated id. Negative ids are the stopped-items
            ' rows, so CurrentProcess 12 keeps both 12 and -12.
            If CurrentProcess <> 0 Then
                'Filtra pelo processo
                processos = (From p As PainelControle In processos Where p.ProcessId = CurrentProcess OrElse p.ProcessId = -1 * CurrentProcess Select p).ToArray()
            End If
            pnProcessos.Visible = True
            lblProcessos.Text = GetText("procs")

            ' Assigning the data lets the pager compute PageCount and PageDataItems, which the
            ' label and BindProcesses then read.
            LeftWebPager.DataSource = processos
            lblLeftTotalPages.Text = GetText("pagingof") + " " & LeftWebPager.PageCount

            ' The pager controls are shown only when there is more than one page.
            If LeftWebPager.PageCount <= 1 Then
                pnlPagerProcessos.Visible = False
            Else
                pnlPagerProcessos.Visible = True
            End If

            BindProcesses()
        Else
            pnProcessos.Visible = False
        End If
    End Sub

    Private Sub BindProcesses()
        ' Binds only the current page's items, so a page change just rebinds the repeater without
        ' reloading data.
        rptProcessos.DataSource = LeftWebPager.PageDataItems
        rptProcessos.DataBind()
    End Sub

    Protected Sub rptProcessos_OnItemDataBound(sender As Object, e As RepeaterItemEventArgs) Handles rptProcessos.ItemDataBound
        If e.Item.ItemType <> ListItemType.Header AndAlso e.Item.ItemType <> ListItemType.Footer Then
            Dim process As PainelControle = CType(e.Item.DataItem, PainelControle)
            Dim link As LinkButton = CType(e.Item.FindControl("lnkProcess"), LinkButton)
            Dim divChart As HtmlGenericControl = CType(e.Item.FindControl("divChartProcess"), HtmlGenericControl)
            Dim divChartComplement As HtmlGenericControl = CType(e.Item.FindControl("divChartProcessComplement"), HtmlGenericControl)
            Dim divChartValue As HtmlGenericControl = CType(e.Item.FindControl("divChartProcessValue"), HtmlGenericControl)
            ' A negative id marks the stopped-items row for that process, and its name is shown
            ' through the "stoppeditems" text template.
            If process.ProcessId < 0 Then
                link.Text = String.Format(GetText("stoppeditems"), process.ProcessName)
            Else
                link.Text = process.ProcessName
            End If

            ProcessChartComposite(divChart, divChartComplement, divChartValue, process)
        End If
    End Sub

    Private Sub ProcessChartComposite(divChart As HtmlGenericControl, divChartComplement As HtmlGenericControl, divChartValue As HtmlGenericControl, listInfo As PainelControle)
        ' The bar width is this item's share of the largest count, capped at 85%, and the grey
        ' complement fills the rest minus 15%. For example, 30 of 60 gives a 50% bar and a 35%
        ' complement, while the largest item gives 85% and 0%. Concatenating a Double uses the
        ' current culture, so the comma is replaced to give CSS a decimal point.
        Dim flDivSize As Double = (listInfo.ItemCount / MaxProcessItems) * 100
        If flDivSize > 85 Then flDivSize = 85
        Dim szDivWidth As String = (flDivSize & "%").Replace(",", ".")
        Dim szDivComplementWidth As String = (100.0 - flDivSize - 15 & "%").Replace(",", ".")
        divChartValue.InnerText = listInfo.ItemCount.ToString()
        divChart.Attributes.CssStyle.Add("width", szDivWidth)
        divChart.Attributes.CssStyle.Add("height", "20px")
        divChart.Attributes.CssStyle.Add("background-color", "#4096EE")
        divChartComplement.Attributes.CssStyle.Add("width", szDivComplementWidth)
        divChartComplement.Attributes.CssStyle.Add("height", "20px")
        divChartComplement.Attributes.CssStyle.Add("background-color", "#f0f0f0")
    End Sub

#End Region

#Region "Listagem de Produtividade"

    Private _MaxUserItems As Integer
    Private ReadOnly Property MaxUserItems As Integer
        Get
            If _MaxUserItems <= 0 Then
                ' Same caching rule as MaxProcessItems, applied to the users bound to
                ' RightWebPager.
                _MaxUserItems = RightWebPager.DataSource.Cast(Of Object)().Select(Function(p) CType(p, PainelUsers)).Max(Function(p) p.ItemCount)
            End If

            Return _MaxUserItems
        End Get
    End Property

    Private Sub PreparaListagemProdutividade()

        ' Passes CurrentProcess to the listing, so the productivity figures follow the same
        ' process filter as the process list.
        Dim usuarios() As PainelUsers = Listagens.PainelControle.ListItensUser(CurrentProcess).ToArray()

        If usuarios IsNot Nothing AndAlso usuarios.Any() Then
            pnProdutividade.Visible = True
            lblProductivity.Text = GetText("productivity")

            RightWebPager.DataSource = usuarios
            lblRightTotalPages.Text = GetText("pagingof") + " " & RightWebPager.PageCount

            If RightWebPager.PageCount <= 1 Then
                pnlPagerProdutividade.Visible = False
            Else
                pnlPagerProdutividade.Visible = True
            End If

            BindProdutividade()
        Else
            pnProdutividade.Visible = False
        End If
    End Sub

    Private Sub BindProdutividade()
        rptProdutividade.DataSource = RightWebPager.PageDataItems
        rptProdutividade.DataBind()
    End Sub

    ''' <summary>
    ''' Gives each user's count as a percentage of the largest one, for example 15 of 60 gives
    ''' "25%". It returns "0%" when the maximum is zero, and InvariantCulture keeps the decimal
    ''' point a dot.
    ''' </summary>
    Protected Function CalcProductivityBarWidth(value As Integer) As String
        Dim prcBarWidth As Double = 0
        If MaxUserItems > 0 Then
            prcBarWidth = value / MaxUserItems * 100
        End If
        Return String.Format("{0}%", prcBarWidth.ToString(CultureInfo.InvariantCulture))
    End Function

#End Region

#Region "Chart"

    ''' <summary>
    ''' Collects every process id in the process list, including negative stopped-items ids and rows
    ''' on other pages. It returns False when there are no ids or no SLA rows, so the caller can
    ''' hide the chart panel.
    ''' </summary>
    Private Function BindSLAProcessos() As Boolean
        Dim processos As New List(Of Integer)
        If LeftWebPager.DataSource IsNot Nothing Then
            For Each processo As PainelControle In CType(LeftWebPager.DataSource, IEnumerable(Of PainelControle))
                processos.Add(processo.ProcessId)
            Next
        End If
        If processos.Count = 0 Then Return False

        Dim slas As IEnumerable(Of PainelSLASummary) = Listagens.PainelControle.GetSLAProcesso(processos)

        If slas IsNot Nothing AndAlso slas.Count > 0 Then
            chtProcessos.ChartTitle.Text = GetText("procs")
            ' Clearing first keeps repeated binds from stacking extra pie series.
            chtProcessos.PlotArea.Series.Clear()

            chtProcessos.Legend.Appearance.Visible = True
            chtProcessos.Legend.Appearance.Position = ChartLegendPosition.Bottom

            Dim serieProcessos As New PieSeries
            ' Each slice takes its label from SLAStatus, its color from SLAColor and its size from
            ' ItemCount. The tooltip template reads SLAChartTooltip from the data item on the
            ' client.
            serieProcessos.NameField = "SLAStatus"
            serieProcessos.LabelsAppearance.Visible = False
            serieProcessos.TooltipsAppearance.ClientTemplate = "#=dataItem.SLAChartTooltip#"
            serieProcessos.ColorField = "SLAColor"
            serieProcessos.DataFieldY = "ItemCount"
            chtProcessos.PlotArea.Series.Add(serieProcessos)

            chtProcessos.DataSource = slas
            chtProcessos.DataBind()
            chtProcessos.Visible = True
            ' Points the client click at the matching handler registered by
            ' InicializaScriptsProcesso.
            chtProcessos.OnClientSeriesClicked = String.Format("ProcessClicked{0}", Me.ID)
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Decodes the hidden field written by the chart scripts. "PR:5" opens the list for SLA item 5
    ''' with the current user as process manager, and "ST:5" opens it for SLA step 5 with the
    ''' current user as step manager. Any other value raises nothing.
    ''' </summary>
    Private Sub updateButton_Click(sender As Object, e As EventArgs) Handles updateButton.Click
        ClearPageState()
        If updValue.Value.StartsWith("PR:") Then
            RaiseEvent ExibirLista(Me, New ExibirListaEventArgs With {.SLAItemId = CInt(updValue.Value.Substring(3)),
                                                                      .Referrer = "SUMMARY",
                                                                      .ProcessoId = CurrentProcess,
                                                                      .GestorProcessoId = UserInfoManager.CurrentUser.Id})
        ElseIf updValue.Value.StartsWith("ST:") Then
            RaiseEvent ExibirLista(Me, New ExibirListaEventArgs With {.SLAEtapaId = CInt(updValue.Value.Substring(3)),
                                                                      .Referrer = "SUMMARY",
                                                                      .ProcessoId = CurrentProcess,
                                                                      .GestorEtapaId = UserInfoManager.CurrentUser.Id})
        End If
        ' Clearing the field keeps a later postback from repeating the same selection.
        updValue.Value = String.Empty
    End Sub

    Private Function BindSLAEtapas() As Boolean
        ' Unlike the process chart, the series are cleared before the data check, so an empty
        ' result leaves the chart without a series.
        chtEtapas.PlotArea.Series.Clear()
        Dim processos As New List(Of Integer)
        If LeftWebPager.DataSource IsNot Nothing Then
            For Each processo As PainelControle In CType(LeftWebPager.DataSource, IEnumerable(Of PainelControle))
                processos.Add(processo.ProcessId)
            Next
        End If
        If processos.Count = 0 Then Return False

        ' Uses the same process ids as the process chart but asks for step-level SLA summaries.
        Dim slas As IEnumerable(Of PainelSLASummary) = Listagens.PainelControle.GetSLAEtapas(processos)

        If slas IsNot Nothing AndAlso slas.Count > 0 Then
            chtEtapas.ChartTitle.Text = GetText("wfsteps")

            chtEtapas.Legend.Appearance.Visible = True
            chtEtapas.Legend.Appearance.Position = ChartLegendPosition.Bottom

            Dim serieEtapas As New PieSeries
            serieEtapas.NameField = "SLAStatus"
            serieEtapas.LabelsAppearance.Visible = False
            serieEtapas.TooltipsAppearance.ClientTemplate = "#=dataItem.SLAChartTooltip#"
            serieEtapas.ColorField = "SLAColor"
            serieEtapas.DataFieldY = "ItemCount"
            chtEtapas.PlotArea.Series.Add(serieEtapas)

            chtEtapas.DataSource = slas
            chtEtapas.DataBind()
            chtEtapas.Visible = True
            ' Points the client click at the handler registered by InicializaScriptsEtapa, whose
            ' "ST:" prefix routes the postback to the step branch.
            chtEtapas.OnClientSeriesClicked = String.Format("StepClicked{0}", Me.ID)
            Return True
        Else
            Return False
        End If
    End Function

#End Region

#Region "Paging and Commands"

    Protected Sub LeftWebPager_PageChanged(sender As Object, e As EventArgs) Handles LeftWebPager.PageChanged
        BindProcesses()
    End Sub

    Protected Sub RightWebPager_PageChanged(sender As Object, e As EventArgs) Handles RightWebPager.PageChanged
        BindProdutividade()
    End Sub

    ''' <summary>
    ''' Called before every navigation event, so the "slaetapas" ViewState entry does not carry over
    ''' into the next view.
    ''' </summary>
    Private Sub ClearPageState()
        Me.ViewState.Remove("slaetapas")
    End Sub

    Private Sub rptProcessos_ItemCommand(source As Object, e As RepeaterCommandEventArgs) Handles rptProcessos.ItemCommand
        If e.CommandName.Equals("GetProcess") Then
            ClearPageState()
            ' A positive id opens the process itself. Zero or a negative stopped-items id opens an
            ' item list filtered by that same id instead.
            If CInt(e.CommandArgument) > 0 Then
                RaiseEvent ExibirProcesso(Me, New ExibirProcessoEventArgs With {.ProcessoId = CInt(e.CommandArgument)})
            Else
                RaiseEvent ExibirLista(Me, New ExibirListaEventArgs With {.ProcessoId = CInt(e.CommandArgument)})
            End If
        End If
    End Sub

    Private Sub rptProdutividade_ItemCommand(source As Object, e As RepeaterCommandEventArgs) Handles rptProdutividade.ItemCommand
        If e.CommandName.StartsWith("GetProductivity") Then
            Dim loggedId As Integer = UserInfoManager.CurrentUser.Id
            ClearPageState()
            Dim selUsers As ExibirListaEventArgs.UserType = ExibirListaEventArgs.UserType.All
            ' The command-name suffix picks the user filter: "tyAtt" gives Attached, "tyNAtt"
            ' gives NotAttached, and any other GetProductivity command gives All. The two suffixes
            ' cannot both match, so the check order does not matter.
            If e.CommandName.EndsWith("tyAtt") Then
                selUsers = ExibirListaEventArgs.UserType.Attached
            ElseIf e.CommandName.EndsWith("tyNAtt") Then
                selUsers = ExibirListaEventArgs.UserType.NotAttached
            End If
            ' The logged-in user is passed as both process manager and step manager, together with
            ' the clicked user's id from the command argument.
            Dim eventArgs As New ExibirListaEventArgs With {.UserId = CInt(e.CommandArgument),
                                                            .SelUser = selUsers,
                                                            .Referrer = "SUMMARY",
                                                            .ProcessoId = CurrentProcess,
                                                            .GestorProcessoId = loggedId,
                                                            .GestorEtapaId = loggedId}
            RaiseEvent ExibirLista(Me, eventArgs)
        End If
    End Sub

#End Region

End Class
