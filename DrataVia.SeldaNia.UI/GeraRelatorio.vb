' Lets a user configure a report fed either by a form's data or by a stored procedure on a chosen
' connection, saving its columns, filters or parameters, access lists and chart options. Page_Load
' fixes the culture, derives the report type from the radio buttons and, on the first request,
' fills the combos and reloads the saved report named by the encrypted ID parameter. Tab clicks
' and OK write the configuration through SalvarConfig and rewrite every field row through
' SalvarCampos, which deletes and reinserts them. ContentId, FormId, the type character and
' SourceChanged survive postbacks inside MyPageState.
Imports System.Web.UI.WebControls
Imports DrataVia.SeldaNia.Management

Public Class GeraRelatorio
    Inherits System.Web.UI.Page

    Protected WithEvents configpnl As DrataVia.ServerControls.ExtendedUpdatePanel
    Protected WithEvents EditorManager1 As DrataVia.ValdaRex.Controls.Content.EditorManager
    Protected WithEvents summary As ValidationSummary
    Protected WithEvents navegacao As Telerik.Web.UI.RadTabStrip
    Protected WithEvents tabconfig As Telerik.Web.UI.RadTab
    Protected WithEvents tabfiltros As Telerik.Web.UI.RadTab
    Protected WithEvents tabcampos As Telerik.Web.UI.RadTab
    Protected WithEvents tabgraficos As Telerik.Web.UI.RadTab
    Protected WithEvents radMultiPage As Telerik.Web.UI.RadMultiPage
    Protected WithEvents PageConfiguracoes As Telerik.Web.UI.RadPageView
    Protected WithEvents pnlError As Panel
    Protected WithEvents lblError As Label
    Protected WithEvents lblErroDetalhes As Label
    Protected WithEvents pnlConfiguracoes As Panel
    Protected WithEvents lblRelatorioEm As Label
    Protected WithEvents rdbFormulario As RadioButton
    Protected WithEvents rdbProcedure As RadioButton
    Protected WithEvents pnlFormulario As Panel
    Protected WithEvents lblFormulario As Label
    Protected WithEvents ddlForm As DropDownList
    Protected WithEvents rfvFormulario As RequiredFieldValidator
    Protected WithEvents pnlProcedure As PlaceHolder
    Protected WithEvents lblConnection As Label
    Protected WithEvents ddlConnection As DropDownList
    Protected WithEvents lblStoredProcedure As Label
    Protected WithEvents ddlProcedure As DropDownList
    Protected WithEvents pnlOld As Panel
    Protected WithEvents txtParametros As TextBox
    Protected WithEvents lbltituloreport As Label
    Protected WithEvents txttituloreport As TextBox
    Protected WithEvents pnlEdicao As Panel
    Protected WithEvents lblGrupos As Label
    Protected WithEvents listaacesso As DrataVia.ServerControls.AccessList
    Protected WithEvents lblGruposExclusao As Label
    Protected WithEvents ListaAcessoExclusao As DrataVia.ServerControls.AccessList
    Protected WithEvents PageFiltros As Telerik.Web.UI.RadPageView
    Protected WithEvents pnlFiltro As PlaceHolder
    Protected WithEvents lblPreFiltros As Label
    Protected WithEvents dplCampos As DropDownList
    Protected WithEvents dplOperador As DropDownList
    Protected WithEvents txtComparador As TextBox
    Protected WithEvents lblComparador As Label
    Protected WithEvents ddlTipoComparacao As DropDownList
    Protected WithEvents btnInserirFiltro As Button
    Protected WithEvents dtgFiltros As DataGrid
    Protected WithEvents pnlParametros As Panel
    Protected WithEvents pnlParamErro As Panel
    Protected WithEvents lblErrosParametros As Label
    Protected WithEvents dtgParametros As DataGrid
    Protected WithEvents PageCampos As Telerik.Web.UI.RadPageView
    Protected WithEvents pnlCampos As Panel
    Protected WithEvents lblCampos As Label
    Protected WithEvents lblNomeFormulario As Label
    Protected WithEvents lblrelatorioId As Label
    Protected WithEvents lblTipoRelatorio As Label
    Protected WithEvents dtgCampos As DataGrid
    Protected WithEvents lblNomedaProcedure As Label
    Protected WithEvents dtgProcedure As DataGrid
    Protected WithEvents lblNumLinhas As Label
    Protected WithEvents txtPaginacao As TextBox
    Protected WithEvents cpvPginacao As CompareValidator
    Protected WithEvents PageGraficos As Telerik.Web.UI.RadPageView
    Protected WithEvents chkExibeGraficos As CheckBox
    Protected WithEvents pnlGraficos As Panel
    Protected WithEvents lblTitulo As Label
    Protected WithEvents txtTitulo As TextBox
    Protected WithEvents rfvTitulo As RequiredFieldValidator
    Protected WithEvents lblTipoGrafico As Label
    Protected WithEvents ddlTipoGrafico As DropDownList
    Protected WithEvents lblLargura As Label
    Protected WithEvents txtLargura As TextBox
    Protected WithEvents rfvLargura As RequiredFieldValidator
    Protected WithEvents lblAltura As Label
    Protected WithEvents txtAltura As TextBox
    Protected WithEvents chkMostrarValores As CheckBox
    Protected WithEvents lblCampoNome As Label
    Protected WithEvents ddlCampoNome As DropDownList
    Protected WithEvents lblCampoValor As Label
    Protected WithEvents ddlCampoValor As DropDownList
    Protected WithEvents lblPosicaoLegenda As Label
    Protected WithEvents ddlPosicaoLegenda As DropDownList
    Protected WithEvents pnlFuncaoAgrupamento As PlaceHolder
    Protected WithEvents lblFuncaoAgrupamento As Label
    Protected WithEvents ddlFuncaoAgrupamento As DropDownList
    Protected WithEvents pnlCampoAgrupamento As PlaceHolder
    Protected WithEvents lblCampoAgrupamento As Label
    Protected WithEvents ddlCampoAgrupamento As DropDownList
    Protected WithEvents lblErro As Label
    Protected WithEvents btnok As Button
    Protected WithEvents btncancel As System.Web.UI.HtmlControls.HtmlInputButton

    ''' <summary>
    ''' Shared data-access object for report records. GetInfo, Atualiza, AlteraOrdem and the
    ''' procedure listing all go through this one instance, which is created anew with each page
    ''' instance.
    ''' </summary>
    Dim objRelatorioDB As New DLReports
    ''' <summary>
    ''' Comparison type written by ValidaFiltro and read by btnInserirFiltro_Click in the same
    ''' request. It is "T" by default, "N" for numeric and "M" checks, and "D" for dates. It is not
    ''' kept in view state, so it holds a meaningful value only after ValidaFiltro has run.
    ''' </summary>
    Private strTipoComparador As String
    Private strProcedureNome As String

    ''' <summary>
    ''' Key of the report being edited, kept in view state. It stays 0 for a new report until
    ''' BuscaRelatorioProcedure replaces it with the key returned by DLReports.Atualiza. Every
    ''' field, filter and parameter row is written under it.
    ''' </summary>
    Private Property ContentId As Integer
    ''' <summary>
    ''' Form whose fields were last loaded into the grid. CarregarCampos compares it with ddlForm to
    ''' decide whether stored filters and fields belong to a different form and must be deleted,
    ''' then updates it after rebuilding the grid.
    ''' </summary>
    Private Property FormId As Integer
    ''' <summary>
    ''' "F" marks a form report and "P" a procedure report; VerificaTipoFormulario sets it from the
    ''' radio buttons on every request. SalvarConfig and SalvarCampos log a warning and show the E7
    ''' message for any other value.
    ''' </summary>
    Private Property chrTipoRelatorio As Char
    ''' <summary>
    ''' Table carried through view state by MyPageState alongside the other properties.
    ''' </summary>
    Private Property Dados As DataTable
    ''' <summary>
    ''' Raised when the report type, connection, procedure or form selection changes. CarregarCampos
    ''' then deletes the report's filters and fields. The chart tab resets the chart controls from
    ''' an empty configuration before clearing the flag.
    ''' </summary>
    Private Property SourceChanged As Boolean

    ''' <summary>
    ''' Restores the custom properties before the base view state. When the saved state is not a
    ''' MyPageState, the whole object goes to the base class and the properties keep their defaults.
    ''' In that case ContentId is 0 and the type character is empty until VerificaTipoFormulario
    ''' runs.
    ''' </summary>
    Protected Overrides Sub LoadViewState(savedState As Object)
        If savedState Is Nothing OrElse Not (TypeOf savedState Is MyPageState) Then
            MyBase.LoadViewState(savedState)
        Else
            Dim mps As MyPageState = DirectCast(savedState, MyPageState)
            Dados = mps.Dados
            Me.ContentId = mps.ContentId
            Me.chrTipoRelatorio = mps.chrTipoRelatorio
            Me.FormId = mps.FormId
            Me.SourceChanged = mps.SourceChanged
            MyBase.LoadViewState(mps.BaseState)
        End If
    End Sub

    ''' <summary>
    ''' Wraps the base view state together with the custom properties. Any property added here must
    ''' also be read back in LoadViewState and declared on MyPageState, or it is lost between
    ''' postbacks.
    ''' </summary>
    Protected Overrides Function SaveViewState() As Object
        Dim baseState As Object = MyBase.SaveViewState()
        Dim myState As New MyPageState With {
                                                    .BaseState = baseState,
                                                    .Dados = Me.Dados,
                                                    .ContentId = Me.ContentId,
                                                    .FormId = Me.FormId,
                                                    .chrTipoRelatorio = Me.chrTipoRelatorio,
                                                    .SourceChanged = Me.SourceChanged
                                                }
        Return myState
    End Function

    ''' <summary>
    ''' Runs on every request. The type check happens before anything reads chrTipoRelatorio. It
    ''' runs again at the end because the first-request block may have changed which radio button is
    ''' checked.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ' Must come first: it sets the thread culture that later numeric and date conversions
            ' in this request use. It also re-enables OK and hides the error panel left from a
            ' previous failure.
            IniciaPagina()
            Me.Header.Title = MngGlossary.GetText("repconfig")
            ' onload is True so the selections posted back in the combos are kept. Here the call
            ' only derives chrTipoRelatorio and panel visibility from the radio buttons, before
            ' any event handler runs.
            VerificaTipoFormulario(True)
            If Not Page.IsPostBack Then
                TrataRegionalization()
                Me.pnlProcedure.Visible = False
                Me.pnlFormulario.Visible = True
                ' Connections are filled before the report is loaded because the procedure branch
                ' selects the saved connection by text and lists procedures for it.
                MontaConnectionStrings()
                PopulaComboForm()

                ' The report key arrives encrypted in the ID query parameter. Without it ContentId
                ' stays 0 and the page starts a new report.
                If Not String.IsNullOrEmpty(Request("ID")) Then
                    Me.ContentId = Library.Encryption.DecNumber(Request("ID"))
                End If

                If Me.ContentId > 0 Then
                    Dim dtgCampos As New DLCampos
                    dtgCampos.List(Me.ContentId)
                    ' Column 10 holds the chkBusca checkbox. It is shown only when an existing
                    ' report is opened and hidden for a new one.
                    Me.dtgCampos.Columns(10).Visible = True

                    Dim objReport As New Structs.confReports

                    'carrega os dados do relatório
                    objReport = objRelatorioDB.GetInfo(Me.ContentId)

                    If objReport IsNot Nothing Then
                        chrTipoRelatorio = objReport.Tipo

                        ' A stored page count is shown only when positive. A count of 0 leaves the
                        ' box empty, and SalvarConfig later saves 0 again.
                        If Not IsDBNull(objReport.Pagecount) Then
                            If objReport.Pagecount > 0 Then
                                Me.txtPaginacao.Text = objReport.Pagecount
                            End If
                        End If
                        ' A null title is shown as an empty box.
                        Me.txttituloreport.Text = If(objReport.Titulo, String.Empty)
                        Me.txtTitulo.Text = objReport.TituloGrafico

                        ' Chart controls are filled from the saved record before the type-specific
                        ' branch, using the field names already stored for this report.
                        CarregaDadosGrafico(objReport)
                    End If

                    ' Form report: the form's title and key come from the form catalogue for the
                    ' current user. FormId is set to the saved form so a later CarregarCampos does
                    ' not treat it as a change. The combo is selected before
                    ' BuscaRelatorioFormulario, which reads ddlForm.SelectedValue.
                    If objReport IsNot Nothing AndAlso chrTipoRelatorio = "F" Then
                        pnlFiltro.Visible = True
                        pnlCampos.Visible = True
                        txttituloreport.Text = objReport.Titulo
                        Dim objForm As New SelbeRa.Management.DLFormulario
                        Dim objConfFormulario As New SelbeRa.Structs.confFormulario

                        'carrega informações do formulário
                        objConfFormulario = objForm.GetInfo_FormID(objReport.ForNCodigo, ValdaRex.Management.Settings.CurrentUser.Id)

                        Me.FormId = objConfFormulario.Id
                        Me.lblNomeFormulario.Text = objConfFormulario.Titulo
                        Me.listaacesso.SelectedValues = objReport.Listaedicao
                        Me.ListaAcessoExclusao.SelectedValues = objReport.ListaExclusao
                        Me.ddlForm.SelectedValue = FormId

                        objConfFormulario = Nothing

                        BuscaRelatorioFormulario()
                        rdbProcedure.Checked = False

                    ElseIf objReport IsNot Nothing AndAlso chrTipoRelatorio = "P" Then
                        Me.ddlProcedure.ClearSelection()
                        Me.ddlConnection.ClearSelection()

                        If (Me.ddlConnection.Items.FindByText(objReport.Connection)) IsNot Nothing Then
                            Me.ddlConnection.Items.FindByText(objReport.Connection).Selected = True
                        End If

                        If Not IsDBNull(objReport.Parametros) Then
                            Me.txtParametros.Text = objReport.Parametros
                        End If
                        ' Cleared so PreencheComboProcedure rebinds a list for the connection just
                        ' selected.
                        Me.ddlProcedure.Items.Clear()

                        'preenche combos procedure
                        PreencheComboProcedure()

                        If (Me.ddlProcedure.Items.FindByValue(objReport.Procedure)) IsNot Nothing Then
                            Me.ddlProcedure.Items.FindByValue(objReport.Procedure).Selected = True
                        End If
                        Me.listaacesso.SelectedValues = objReport.Listaedicao
                        Me.ListaAcessoExclusao.SelectedValues = objReport.ListaExclusao
                        ' Procedure reports put the stored page count in the box even when it is
                        ' 0.
                        Me.txtPaginacao.Text = objReport.Pagecount
                        Me.pnlFormulario.Visible = False
                        Me.pnlProcedure.Visible = True
                        Me.rdbProcedure.Checked = True

                        Me.pnlParametros.Visible = True
                        Me.pnlFiltro.Visible = False
                        BuscaRelatorioProcedure()
                        BindParametros(False)
                    End If

                    ' Keeps the two radio buttons opposite after either branch.
                    rdbFormulario.Checked = Not rdbProcedure.Checked
                    ' Whatever the branches above made visible, an opened report always starts on
                    ' the configuration tab with only that panel shown.
                    Me.navegacao.SelectedIndex = enmAbas.Configuracoes
                    Me.pnlConfiguracoes.Visible = True
                    Me.pnlCampos.Visible = False
                    Me.pnlFiltro.Visible = False
                Else
                    Me.dtgCampos.Columns(10).Visible = False
                End If
            End If

            VerificaTipoFormulario(True)
        Catch ex As Exception
            ' Failures are only logged. The page still renders with whatever controls were filled
            ' before the exception.
            DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Error, "SeldaNia.UI.GeraRelatorio.PageLoad", ex.ToString(), SeldaNia.Management.MngEventCodes.UINewReport, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' The delete command carries the filter key in CommandArgument. The filter grid is re-read
    ''' afterwards, so the deleted row disappears or the grid hides when no filters remain.
    ''' </summary>
    Private Sub dtgFiltros_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dtgFiltros.ItemCommand
        If e.CommandName = "Exclui" Then
            Dim dbFiltros As New DLFiltros
            dbFiltros.Del(e.CommandArgument, ValdaRex.Management.Settings.CurrentUser.Id)
            BuscaFiltros()
        End If
    End Sub

    ''' <summary>
    ''' Current grid edits are saved first so they survive the rebuild. "Sobe" swaps the stored
    ''' order of this row's field (alias in cell 3) with the row above, and "Desce" with the row
    ''' below. For example, "Sobe" on row 2 passes the aliases of rows 2 and 1.
    ''' BuscaRelatorioFormulario then rebinds the grid sorted by the new order.
    ''' </summary>
    Private Sub dtgCampos_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dtgCampos.ItemCommand

        'Salva os campos
        SalvarCampos()

        If e.CommandName = "Sobe" Then
            objRelatorioDB.AlteraOrdem(Me.ContentId, source.Items(e.Item.ItemIndex).Cells(3).Text, ddlForm.SelectedValue, source.Items(e.Item.ItemIndex - 1).Cells(3).Text)
        ElseIf e.CommandName = "Desce" Then
            objRelatorioDB.AlteraOrdem(Me.ContentId, source.Items(e.Item.ItemIndex).Cells(3).Text, ddlForm.SelectedValue, source.Items(e.Item.ItemIndex + 1).Cells(3).Text)
        End If

        BuscaRelatorioFormulario()

    End Sub

    Private Sub dtgProcedure_ItemDataBound(sender As Object, e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dtgProcedure.ItemDataBound
        If Not IsNothing(e.Item.FindControl("pdplGrupo")) Then
            Dim listaGrupo As New ListItem
            listaGrupo.Text = "Todos"
            listaGrupo.Value = "-2"
            CType(e.Item.FindControl("pdplGrupo"), DropDownList).Items.Insert(0, listaGrupo)
        End If
    End Sub

    ''' <summary>
    ''' The filter is saved only after ValidaFiltro passes, which also sets strTipoComparador. The
    ''' operator is stored by its displayed text and the field by its alias. The value box is
    ''' cleared before the grid is re-read.
    ''' </summary>
    Private Sub btnInserirFiltro_Click(sender As Object, e As System.EventArgs) Handles btnInserirFiltro.Click
        If ValidaFiltro() Then
            Dim objDBFiltros As New DLFiltros
            Dim objFiltro As New Structs.confFiltros

            objFiltro.CampoAlias = Me.dplCampos.SelectedValue
            objFiltro.Operacao = Me.dplOperador.SelectedItem.Text
            objFiltro.RepNCodigo = ContentId
            objFiltro.TipoComparacao = Trim(strTipoComparador)
            objFiltro.ValorComparacao = Me.txtComparador.Text
            objDBFiltros.Add(objFiltro, ValdaRex.Management.Settings.CurrentUser.Id)
            Me.txtComparador.Text = ""
            BuscaFiltros()
        End If
    End Sub

    ''' <summary>
    ''' Each branch shows one panel and persists the current state. Every tab except configuration
    ''' first requires a source: ddlForm past its "-1" placeholder at index 0, or ddlProcedure with
    ''' a selected index. A DropDownList reports a selected index as soon as it holds any item.
    ''' Without a source, the E6 message is shown and the panels stay as they were.
    ''' </summary>
    Private Sub navegacao_TabClick(sender As Object, e As Telerik.Web.UI.RadTabStripEventArgs) Handles navegacao.TabClick
        Try
            If Me.navegacao.SelectedIndex = enmAbas.Configuracoes Then
                Me.pnlConfiguracoes.Visible = True
                Me.pnlCampos.Visible = False
                Me.pnlFiltro.Visible = False
                Me.pnlGraficos.Visible = False

                ' Leaving another tab for configuration saves the field grid so its edits are not
                ' lost.
                Me.SalvarCampos()

                If chrTipoRelatorio = "P" Then
                    Me.pnlFiltro.Visible = False
                    Me.pnlParametros.Visible = True
                End If

            ElseIf Me.navegacao.SelectedIndex = enmAbas.ParametroFiltros Then
                If ddlForm.SelectedIndex > 0 OrElse ddlProcedure.SelectedIndex >= 0 Then
                    Me.pnlConfiguracoes.Visible = False
                    Me.pnlCampos.Visible = False
                    Me.pnlFiltro.Visible = True
                    Me.pnlGraficos.Visible = False
                    Me.lblErro.Visible = False

                    'Carrega dos filtros e verifica o tipo de form
                    If chrTipoRelatorio = "P" Then
                        ' For a procedure, the stored procedure rows for this report are deleted.
                        ' The parameter grid is then rebound with required validators on
                        ' parameters that have no default.
                        Dim objDLFiltrosProcedure As New DLFiltrosProcedure
                        objDLFiltrosProcedure.DelProcedureReport(ContentId, Me.ddlProcedure.SelectedValue)
                        Me.pnlFiltro.Visible = False
                        Me.pnlParametros.Visible = True
                        BindParametros(True)

                    ElseIf chrTipoRelatorio = "F" Then
                        ' CarregarCampos saves the configuration and rebuilds the grid, possibly
                        ' after deleting old fields. SalvarCampos then writes the rebuilt grid
                        ' back so the stored rows match what is shown.
                        Me.CarregarCampos()
                        Me.lblErro.Visible = False
                        Me.SalvarCampos()
                    End If
                Else
                    Me.lblErro.Text = MngGlossary.GetText("E6")
                    Me.lblErro.Visible = True
                End If
            ElseIf Me.navegacao.SelectedIndex = enmAbas.Campos Then
                If ddlForm.SelectedIndex > 0 OrElse ddlProcedure.SelectedIndex >= 0 Then
                    Me.lblErro.Visible = False
                    Me.pnlConfiguracoes.Visible = False
                    Me.pnlCampos.Visible = True
                    Me.pnlFiltro.Visible = False
                    Me.pnlGraficos.Visible = False

                    ' For a procedure, the stored procedure rows are removed before CarregarCampos
                    ' runs the procedure again and SalvarCampos rewrites them.
                    If chrTipoRelatorio = "P" Then
                        Dim objDLFiltrosProcedure As New DLFiltrosProcedure
                        objDLFiltrosProcedure.DelProcedureReport(ContentId, Me.ddlProcedure.SelectedValue)
                    End If
                    Me.CarregarCampos()
                    Me.SalvarCampos()
                Else
                    Me.lblErro.Text = MngGlossary.GetText("E6")
                    Me.lblErro.Visible = True
                End If
            ElseIf Me.navegacao.SelectedIndex = enmAbas.Gráficos Then
                If ddlForm.SelectedIndex > 0 OrElse ddlProcedure.SelectedIndex >= 0 Then
                    Me.pnlConfiguracoes.Visible = False
                    Me.pnlCampos.Visible = False
                    Me.pnlFiltro.Visible = False
                    ' The configuration is saved first. Then all stored field rows are removed,
                    ' procedure rows through DLFiltrosProcedure and form fields through DLCampos,
                    ' and SalvarCampos rewrites them from the grids.
                    SalvarConfig()
                    If chrTipoRelatorio = "P" Then
                        Dim objDLFiltrosProcedure As New DLFiltrosProcedure
                        objDLFiltrosProcedure.DelProcedureReport(ContentId, Me.ddlProcedure.SelectedValue)
                    Else
                        Dim campos As New DLCampos
                        campos.DelCampos(ContentId, ValdaRex.Management.Settings.CurrentUser.Id)
                    End If
                    Me.SalvarCampos()

                    ' After a source change, the chart controls are reloaded from a blank
                    ' configuration, so choices made for the previous form or procedure are
                    ' dropped. The flag is then cleared so this happens once per change.
                    If SourceChanged Then
                        Dim dadosRelatorio As New Structs.confReports
                        dadosRelatorio = New Structs.confReports

                        CarregaDadosGrafico(dadosRelatorio)

                        SourceChanged = False
                    End If

                    If chkExibeGraficos.Checked Then
                        Me.pnlGraficos.Visible = True
                    Else
                        Me.pnlGraficos.Visible = False
                    End If
                Else
                    Me.lblErro.Text = MngGlossary.GetText("E6")
                    Me.lblErro.Visible = True
                End If
            End If
        Catch ex As Exception
            ' Any failure while switching tabs shows the error panel with the procedure name and
            ' the exception text. Both the tab strip and the multipage are forced back to
            ' configuration, the configuration panel is hidden and OK is disabled. IniciaPagina
            ' re-enables OK on the next request.
            lblError.Text = MngGlossary.GetText("E8") & " - " & Me.ddlProcedure.SelectedValue
            lblErroDetalhes.Text = ex.ToString()
            navegacao.SelectedIndex = enmAbas.Configuracoes
            radMultiPage.SelectedIndex = enmAbas.Configuracoes
            pnlError.Visible = True
            Me.pnlConfiguracoes.Visible = False
            btnok.Enabled = False
        End Try
    End Sub

    ''' <summary>
    ''' Fills the chart combos from the field names stored for the report, then applies each saved
    ''' setting. Text settings are applied only when non-blank, so an empty record leaves the
    ''' defaults. The aggregate-function list appears only when a real value field is selected,
    ''' since index 0 of ddlCampoValor is the "count()" entry. The grouping field shows for chart
    ''' types 0, 1 and 3, the same rule ddlTipoGrafico_SelectedIndexChanged applies.
    ''' </summary>
    Private Sub CarregaDadosGrafico(confReports As Structs.confReports)
        Dim campos As DataTable
        Dim dtgCampos As New DLCampos
        campos = dtgCampos.List(Me.ContentId)

        LoadChartDropDowns(campos)

        ' The chart-type items carry values 0 to 4 from TrataRegionalization, so the stored number
        ' is matched by its string form.
        Me.ddlTipoGrafico.SelectedValue = confReports.VisualizacaoGrafico.ToString()

        Me.txtLargura.Text = confReports.LarguraGrafico.ToString()
        Me.txtAltura.Text = confReports.AlturaGrafico.ToString()
        Me.chkExibeGraficos.Checked = confReports.ExibeGrafico

        If chkExibeGraficos.Checked Then
            Me.pnlGraficos.Visible = True
        Else
            Me.pnlGraficos.Visible = False
        End If
        If Not String.IsNullOrWhiteSpace(confReports.MostraValoresGrafico) Then
            ' The stored text is converted to Boolean for the checkbox.
            Me.chkMostrarValores.Checked = confReports.MostraValoresGrafico
        End If
        If Not String.IsNullOrWhiteSpace(confReports.CampoNomeGrafico) Then
            Me.ddlCampoNome.SelectedValue = confReports.CampoNomeGrafico.ToString()
        End If
        If Not String.IsNullOrWhiteSpace(confReports.CampoValorGrafico) Then
            Me.ddlCampoValor.SelectedValue = confReports.CampoValorGrafico.ToString()
        End If
        If ddlCampoValor.SelectedIndex > 0 Then
            Me.pnlFuncaoAgrupamento.Visible = True
            ' Values "0" to "3" match the list ddlValue_SelectedIndexChanged builds, so a saved
            ' function value selects the same entry either way.
            Me.ddlFuncaoAgrupamento.Items.Insert(0, New ListItem(MngGlossary.GetText("T53"), "0"))
            Me.ddlFuncaoAgrupamento.Items.Insert(1, New ListItem(MngGlossary.GetText("T54"), "1"))
            Me.ddlFuncaoAgrupamento.Items.Insert(2, New ListItem(MngGlossary.GetText("T55"), "2"))
            Me.ddlFuncaoAgrupamento.Items.Insert(3, New ListItem(MngGlossary.GetText("T56"), "3"))
        Else
            Me.pnlFuncaoAgrupamento.Visible = False
        End If

        If Not String.IsNullOrWhiteSpace(confReports.PosicaoLegendaGrafico) Then
            Me.ddlPosicaoLegenda.SelectedValue = confReports.PosicaoLegendaGrafico.ToString()
        End If
        ' This must follow the insertions above; selecting a value before the list holds it would
        ' find no match.
        If Not String.IsNullOrWhiteSpace(confReports.FuncaoAgrupamentoGrafico) Then
            Me.ddlFuncaoAgrupamento.SelectedValue = confReports.FuncaoAgrupamentoGrafico.ToString()
        End If
        If Not String.IsNullOrWhiteSpace(confReports.CampoAgrupamento) Then
            Me.ddlCampoAgrupamento.SelectedValue = confReports.CampoAgrupamento.ToString()
        End If

        ' SelectedValue is a string compared with integers, so Visual Basic converts it to a
        ' number for each test.
        If ddlTipoGrafico.SelectedValue = 0 OrElse ddlTipoGrafico.SelectedValue = 3 OrElse ddlTipoGrafico.SelectedValue = 1 Then
            pnlCampoAgrupamento.Visible = True
        Else
            pnlCampoAgrupamento.Visible = False
        End If

    End Sub

    ''' <summary>
    ''' Runs only when the page validators pass. With a source chosen, the configuration and field
    ''' rows are saved, plus the parameters for a procedure report. The dialog closes unless this is
    ''' a procedure report on the parameter tab whose parameters failed. For example, a date
    ''' parameter that does not parse makes AtualizaParametrosProcedure return False, and the
    ''' validator marks stay visible.
    ''' </summary>
    Private Sub btnOk_Click(sender As Object, e As System.EventArgs) Handles btnok.Click
        If Me.Page.IsValid Then
            Dim isValidParameters As Boolean

            If ddlForm.SelectedIndex > 0 OrElse ddlProcedure.SelectedIndex >= 0 Then
                SalvarConfig()

                Me.SalvarCampos()

                If chrTipoRelatorio = "P" Then
                    isValidParameters = AtualizaParametrosProcedure()
                End If
            End If

            ' isValidParameters stays False when no source is chosen or the report is a form
            ' report. In those cases the first two conditions decide whether the dialog closes.
            If chrTipoRelatorio <> "P" OrElse Me.navegacao.SelectedIndex <> enmAbas.ParametroFiltros OrElse isValidParameters Then
                CloseAndRefresh()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Registers the CloseAndRebind client call through ScriptManager against the update panel, so
    ''' it also runs when OK is posted as a partial update.
    ''' </summary>
    Private Sub CloseAndRefresh()
        System.Web.UI.ScriptManager.RegisterStartupScript(Me.configpnl, Me.configpnl.GetType(), "SelbeRaScript", "CloseAndRebind();", True)
    End Sub

    ''' <summary>
    ''' A new connection means a new procedure list and a new source, so stored fields and filters
    ''' are dropped on the next load.
    ''' </summary>
    Private Sub ddlConnection_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddlConnection.SelectedIndexChanged
        Me.PreencheComboProcedure()
        Me.SourceChanged = True
    End Sub

    Private Sub rdbFormulario_CheckedChanged(sender As Object, e As EventArgs) Handles rdbFormulario.CheckedChanged
        Me.ReportTypeChanged()
    End Sub

    Private Sub rdbProcedure_CheckedChanged(sender As Object, e As EventArgs) Handles rdbProcedure.CheckedChanged
        Me.ReportTypeChanged()
    End Sub

    ''' <summary>
    ''' Both radio buttons route here. VerificaTipoFormulario without onload resets the other mode's
    ''' combos to their first item. The editing panel is shown only for form reports.
    ''' </summary>
    Private Sub ReportTypeChanged()
        Me.SourceChanged = True

        VerificaTipoFormulario()

        Me.pnlEdicao.Visible = rdbFormulario.Checked
    End Sub

    ''' <summary>
    ''' Grouping applies only to chart types 0, 1 and 3, matching the rule in CarregaDadosGrafico.
    ''' </summary>
    Protected Sub ddlTipoGrafico_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddlTipoGrafico.SelectedIndexChanged
        If ddlTipoGrafico.SelectedValue = 0 OrElse ddlTipoGrafico.SelectedValue = 3 OrElse ddlTipoGrafico.SelectedValue = 1 Then
            pnlCampoAgrupamento.Visible = True
        Else
            pnlCampoAgrupamento.Visible = False
        End If
    End Sub

#Region "Métodos Privados"

    ''' <summary>
    ''' Uses pt-BR with a day/month/year short date pattern. As a result, IsDate, Date.TryParse and
    ''' implicit string conversions in this request read day-first dates and use a comma as the
    ''' decimal separator.
    ''' </summary>
    Private Sub IniciaPagina()
        Dim cultureInfo As System.Globalization.CultureInfo = New System.Globalization.CultureInfo("pt-BR")
        Dim dateTimeInfo As System.Globalization.DateTimeFormatInfo = New System.Globalization.DateTimeFormatInfo()
        dateTimeInfo.DateSeparator = "/"
        dateTimeInfo.ShortDatePattern = "dd/MM/yyyy"
        cultureInfo.DateTimeFormat = dateTimeInfo
        System.Threading.Thread.CurrentThread.CurrentCulture = cultureInfo

        Me.btnok.Enabled = True
        'Configura o painel de erro
        Me.pnlError.Visible = False
    End Sub

    ''' <summary>
    ''' Fills the connection aliases once. When view state has already restored the items, the list
    ''' is left as is, keeping the user's selection.
    ''' </summary>
    Private Sub MontaConnectionStrings()
        Dim arrConnection As ArrayList
        If Me.ddlConnection.Items.Count <= 0 Then
            Dim objConnection As New ConnectionString.Connection
            arrConnection = objConnection.ListAliases
            For i As Integer = 0 To arrConnection.Count - 1
                ' Each item is built from text only, so its value equals the alias. Reports store
                ' the connection by text, and Page_Load finds it again with FindByText.
                Me.ddlConnection.Items.Add(New ListItem(arrConnection.Item(i)))
            Next
        End If
    End Sub

    ''' <summary>
    ''' Runs only on the first request. Besides captions, it builds the chart-type items with values
    ''' 0 to 4 and the legend items with values 0 and 1. Grid headers are set by column index, so
    ''' the column order of dtgProcedure and dtgCampos must match these positions. ddlTipoComparacao
    ''' must already hold four items.
    ''' </summary>
    Private Sub TrataRegionalization()
        btnok.Text = DrataVia.Globalization.Glossary.GetText("ok", Nothing)
        btncancel.Value = DrataVia.Globalization.Glossary.GetText("cancel", Nothing)
        Me.btnInserirFiltro.Text = MngGlossary.GetText("B2")
        Me.lblFormulario.Text = MngGlossary.GetText("form")
        Me.rdbFormulario.Text = MngGlossary.GetText("form")
        Me.lblStoredProcedure.Text = MngGlossary.GetText("T3")
        Me.rdbProcedure.Text = MngGlossary.GetText("T3")
        Me.lblConnection.Text = MngGlossary.GetText("connection")
        Me.lbltituloreport.Text = MngGlossary.GetText("T11")
        Me.lblGrupos.Text = MngGlossary.GetText("T12")
        Me.lblGruposExclusao.Text = MngGlossary.GetText("T35")
        Me.lblCampos.Text = MngGlossary.GetText("T16")
        Me.lblTipoGrafico.Text = MngGlossary.GetText("T36")
        Me.lblCampoAgrupamento.Text = MngGlossary.GetText("T37")
        Me.lblTitulo.Text = MngGlossary.GetText("T38")
        Me.lblLargura.Text = MngGlossary.GetText("T39")
        Me.lblAltura.Text = MngGlossary.GetText("T40")
        Me.chkMostrarValores.Text = MngGlossary.GetText("T41")
        Me.lblCampoNome.Text = MngGlossary.GetText("T42")
        Me.lblCampoValor.Text = MngGlossary.GetText("T43")
        Me.lblPosicaoLegenda.Text = MngGlossary.GetText("T44")
        Me.lblRelatorioEm.Text = MngGlossary.GetText("reportType")
        Me.lblFuncaoAgrupamento.Text = MngGlossary.GetText("T45")
        ' The chart-type values drive grouping visibility elsewhere: 0, 1 and 3 show the grouping
        ' field, while 2 and 4 hide its combo.
        Me.ddlTipoGrafico.Items.Clear()
        Me.ddlTipoGrafico.Items.Add(New ListItem(MngGlossary.GetText("T46"), 0))
        Me.ddlTipoGrafico.Items.Add(New ListItem(MngGlossary.GetText("T47"), 1))
        Me.ddlTipoGrafico.Items.Add(New ListItem(MngGlossary.GetText("T48"), 2))
        Me.ddlTipoGrafico.Items.Add(New ListItem(MngGlossary.GetText("T49"), 3))
        Me.ddlTipoGrafico.Items.Add(New ListItem(MngGlossary.GetText("T50"), 4))
        Me.ddlPosicaoLegenda.Items.Clear()
        Me.ddlPosicaoLegenda.Items.Add(New ListItem(MngGlossary.GetText("T51"), 0))
        Me.ddlPosicaoLegenda.Items.Add(New ListItem(MngGlossary.GetText("T52"), 1))
        Me.chkExibeGraficos.Text = MngGlossary.GetText("T58")

        'cabeçalhos do grid de procedure
        Me.dtgProcedure.Columns(0).HeaderText = MngGlossary.GetText("T17")
        Me.dtgProcedure.Columns(1).HeaderText = MngGlossary.GetText("T18")
        Me.dtgProcedure.Columns(2).HeaderText = MngGlossary.GetText("T19")
        Me.dtgProcedure.Columns(3).HeaderText = MngGlossary.GetText("T20")
        Me.dtgProcedure.Columns(4).HeaderText = MngGlossary.GetText("T22")

        Me.dtgCampos.Columns(3).HeaderText = MngGlossary.GetText("T17")
        Me.dtgCampos.Columns(4).HeaderText = MngGlossary.GetText("T18")
        Me.dtgCampos.Columns(5).HeaderText = MngGlossary.GetText("T19")
        Me.dtgCampos.Columns(6).HeaderText = MngGlossary.GetText("T20")
        Me.dtgCampos.Columns(7).HeaderText = MngGlossary.GetText("T21")
        Me.dtgCampos.Columns(8).HeaderText = MngGlossary.GetText("T22")
        Me.dtgCampos.Columns(9).HeaderText = MngGlossary.GetText("T23")
        Me.dtgCampos.Columns(10).HeaderText = MngGlossary.GetText("T24")
        Me.dtgCampos.Columns(11).HeaderText = MngGlossary.GetText("T25")
        Me.dtgCampos.Columns(12).HeaderText = MngGlossary.GetText("T26")

        Me.lblNumLinhas.Text = MngGlossary.GetText("T27")

        Me.lblPreFiltros.Text = MngGlossary.GetText("T28")

        Me.ddlTipoComparacao.Items(0).Text = MngGlossary.GetText("T29")
        Me.ddlTipoComparacao.Items(1).Text = MngGlossary.GetText("T30")
        Me.ddlTipoComparacao.Items(2).Text = MngGlossary.GetText("T31")
        Me.ddlTipoComparacao.Items(3).Text = MngGlossary.GetText("T32")

        Me.navegacao.Tabs(0).Text = MngGlossary.GetText("T13")
        Me.navegacao.Tabs(2).Text = MngGlossary.GetText("T14")
        Me.navegacao.Tabs(3).Text = MngGlossary.GetText("chart")

        ' chrTipoRelatorio was already set from the radio buttons by VerificaTipoFormulario
        ' earlier in Page_Load. Tab 1 is therefore labelled for parameters or for filters.
        If chrTipoRelatorio = "P" Then
            Me.navegacao.Tabs(1).Text = MngGlossary.GetText("A4")
        Else
            Me.navegacao.Tabs(1).Text = MngGlossary.GetText("T15")
        End If

    End Sub

    ''' <summary>
    ''' Re-reads the report's filters. A non-empty result is rebound and shown; an empty one hides
    ''' the grid instead of binding zero rows.
    ''' </summary>
    Private Sub BuscaFiltros()
        Dim dtbFiltros As New DLFiltros
        Dim dtbFiltrosFormulario As DataTable

        'busca os filtros
        dtbFiltrosFormulario = dtbFiltros.ListFiltro(Me.ContentId)
        If dtbFiltrosFormulario.Rows.Count > 0 Then
            Me.dtgFiltros.DataSource = dtbFiltrosFormulario
            Me.dtgFiltros.DataBind()
            Me.dtgFiltros.Visible = True
        Else
            Me.dtgFiltros.Visible = False
        End If

    End Sub

    ''' <summary>
    ''' Builds the form-report field list by reflection: the form's prototype control is loaded, its
    ''' value object cloned, and each public property becomes a field. Properties are ordered by the
    ''' Ordem stored for this report; if no property matches a stored alias, the raw property order
    ''' is used. A non-public SensibleFields property, when present, names fields whose search
    ''' options ConfigCampos locks. The filter-field combo, field grid and filter grid are bound in
    ''' that order.
    ''' </summary>
    Private Sub BuscaRelatorioFormulario()

        Dim objForm As New SelbeRa.Management.DLFormulario
        Dim objConfForm As New SelbeRa.Structs.confFormulario
        objConfForm = objForm.GetInfo_FormID(Me.ddlForm.SelectedValue, ValdaRex.Management.Settings.CurrentUser.Id)

        'Carrega o Prototipo
        Dim strPathArquivo As String = SelbeRa.Management.Ferramentas.Diretorios.GetPathName(objConfForm.PortalID, objConfForm.AreaID, objConfForm.Id, ValdaRex.Management.Settings.CurrentUser.Id, False)
        ' The prototype control file name is the form's alias followed by "ProtoType.ascx", placed
        ' under the form's directory.
        strPathArquivo = strPathArquivo & objConfForm.Apelido & "ProtoType.ascx"
        ' CObj forces late binding, so CloneValueObject is resolved at run time on the loaded
        ' control.
        Dim objValueObject = CObj(Me.LoadControl(strPathArquivo)).CloneValueObject()

        Dim arrProps() As Reflection.PropertyInfo = objValueObject.GetType().GetProperties()

        ' Only an instance, non-public SensibleFields is found; a public one would not be picked
        ' up with these flags.
        Dim sensibleFieldsProperty As Reflection.PropertyInfo = objValueObject.GetType().GetProperty("SensibleFields", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
        Dim sensibleFields As IEnumerable(Of String) = Nothing
        If sensibleFieldsProperty IsNot Nothing Then
            sensibleFields = CType(sensibleFieldsProperty.GetValue(objValueObject), IEnumerable(Of String))
        End If

        ' An empty list stands in when the property is absent, so Contains can be called on it
        ' later.
        If sensibleFields Is Nothing Then sensibleFields = New List(Of String)

        Dim listaPropriedades As New List(Of Reflection.PropertyInfo)
        Dim listaCampos As New List(Of Structs.confCampos)
        Dim objCampos As New DLCampos
        For Each propriedades In arrProps
            ' One stored-field lookup per property, by report, form and property name.
            listaCampos.Add(objCampos.GetInfo(Me.ContentId, ddlForm.SelectedValue, propriedades.Name))
        Next

        ' OrderBy follows the stored order. For example, stored orders A=2, B=1, C=3 list B, A, C.
        ' Stored aliases with no matching property are skipped.
        For Each campo In listaCampos.OrderBy(Function(x) x.Ordem).Select(Function(x) x.cAlias)
            Dim tProperty As Reflection.PropertyInfo = arrProps.FirstOrDefault(Function(x) x.Name = campo)
            If tProperty IsNot Nothing Then
                listaPropriedades.Add(tProperty)
            End If
        Next

        If listaPropriedades IsNot Nothing AndAlso listaPropriedades.Any Then
            dtgCampos.DataSource = listaPropriedades
        Else
            dtgCampos.DataSource = arrProps
        End If

        dtgCampos.DataBind()

        ' The filter-field combo always lists every property in reflection order, independent of
        ' the grid order.
        dplCampos.DataSource = arrProps
        dtgCampos.Visible = True
        dtgProcedure.Visible = False

        ' Report fields data binding
        dplCampos.DataTextField = "Name"
        dplCampos.DataValueField = "Name"
        dplCampos.DataBind()


        'preenche grid campos
        PopulaGridCampos(sensibleFields)

        'preenche grid filtro
        BuscaFiltros()
    End Sub

    ''' <summary>
    ''' For each field-grid row, looks up the stored settings by the alias in cell 3 and fills the
    ''' row's controls. Cell 13 receives the order that SalvarCampos saves back. Cell 0 gets the
    ''' control type and cell 14 the data type, both read from the form's object XML; ConfigCampos
    ''' uses them to enable or disable the search options. Rows with no stored settings are left
    ''' untouched.
    ''' </summary>
    Private Sub PopulaGridCampos(sensibleFields As IEnumerable(Of String))
        Dim objDBCampos As New DLCampos
        Dim objCampo As New Structs.confCampos
        Dim objForm As New SelbeRa.Management.DLFormulario
        Dim objFormInfo As New SelbeRa.Structs.confFormulario

        objFormInfo = objForm.GetInfo_FormID(Me.ddlForm.SelectedValue, ValdaRex.Management.Settings.CurrentUser.Id)

        ' Path of the form's objects file, which is read for each row below.
        Dim strObjetosPath As String = SelbeRa.Management.Ferramentas.Diretorios.GetPathName(objFormInfo.PortalID, objFormInfo.AreaID, CInt(Me.ddlForm.SelectedValue), ValdaRex.Management.Settings.CurrentUser.Id, SelbeRa.Management.Ferramentas.Diretorios.TipoArquivo.Objetos)
        Dim xmlDadosObjetos As New System.Xml.XmlDocument
        Dim xmlCampos As System.Xml.XmlNodeList
        Dim intOrdem As Integer
        'seta no grid os campos que catão no relatório
        For i As Integer = 0 To Me.dtgCampos.Items.Count - 1
            'verifica se é columns ou cells
            objCampo = objDBCampos.GetInfo(Me.ContentId, ddlForm.SelectedValue, Me.dtgCampos.Items(i).Cells(3).Text)
            If Not objCampo Is Nothing Then
                CType(Me.dtgCampos.Items(i).Cells(4).FindControl("chkMostra"), CheckBox).Checked = objCampo.Visible
                CType(Me.dtgCampos.Items(i).Cells(5).FindControl("txtTitulo"), TextBox).Text = objCampo.Apelido

                ' A zero position or width leaves the box empty.
                If objCampo.Posicao > 0 Then
                    CType(Me.dtgCampos.Items(i).Cells(7).FindControl("txtOrderBy"), TextBox).Text = objCampo.Posicao
                End If
                If objCampo.Width > 0 Then
                    CType(Me.dtgCampos.Items(i).Cells(8).FindControl("txtLargura"), TextBox).Text = objCampo.Width
                End If

                CType(Me.dtgCampos.Items(i).Cells(9).FindControl("chkRange"), CheckBox).Checked = objCampo.SearchRange
                CType(Me.dtgCampos.Items(i).Cells(10).FindControl("chkBusca"), CheckBox).Checked = objCampo.SearchBusca
                CType(Me.dtgCampos.Items(i).Cells(11).FindControl("chkFiltro"), CheckBox).Checked = objCampo.SearchFiltro

                If objCampo.Acesso = "" Then
                    CType(Me.dtgCampos.Items(i).Cells(6).FindControl("dplGrupo"), DropDownList).ClearSelection()
                Else
                    CType(Me.dtgCampos.Items(i).Cells(6).FindControl("dplGrupo"), DropDownList).SelectedValue = objCampo.Acesso
                End If
                ' A stored title means the stored order is used; otherwise the row index is, so
                ' the third row without settings gets order 2.
                If Not objCampo.Apelido Is Nothing Then
                    intOrdem = objCampo.Ordem
                Else
                    intOrdem = i
                End If

                dtgCampos.Items(i).Cells(13).Text = intOrdem

                xmlDadosObjetos.Load(strObjetosPath)
                ' Matches any child of the root's Objetos element whose Apelido equals the row
                ' alias.
                xmlCampos = xmlDadosObjetos.SelectNodes("*/Objetos/*[Apelido='" & dtgCampos.Items(i).Cells(3).Text & "']")
                If xmlCampos.Count > 0 Then
                    ' Without a Tipo element, or without any matching object, the row is treated
                    ' as "Chave". A missing TipoCampo also becomes "Chave", but cell 14 is not
                    ' touched when no object matches.
                    If Not xmlCampos.Item(0)("Tipo") Is Nothing Then
                        dtgCampos.Items(i).Cells(0).Text = xmlCampos.Item(0)("Tipo").InnerText
                    Else
                        dtgCampos.Items(i).Cells(0).Text = "Chave"
                    End If

                    If Not xmlCampos.Item(0)("TipoCampo") Is Nothing Then
                        dtgCampos.Items(i).Cells(14).Text = xmlCampos.Item(0)("TipoCampo").InnerText
                    Else
                        dtgCampos.Items(i).Cells(14).Text = "Chave"
                    End If
                Else
                    dtgCampos.Items(i).Cells(0).Text = "Chave"
                End If

                ' Sensitive fields are flagged so ConfigCampos can disable all search options for
                ' them.
                ConfigCampos(dtgCampos.Items(i), sensibleFields.Contains(objCampo.cAlias))
            End If
        Next

        xmlDadosObjetos = Nothing
        xmlCampos = Nothing
    End Sub

    ''' <summary>
    ''' Fills the form combo for the current user. The list is limited to the current area when the
    ''' SeldaNia.EncapsulateForms setting is true (the default), and covers all areas otherwise. A
    ''' "-1" placeholder goes to index 0, which is why other methods test SelectedIndex &gt; 0. The
    ''' form named by the encrypted ModInfoId parameter is then preselected when it is in the list.
    ''' </summary>
    Private Sub PopulaComboForm()
        Try
            Dim objForm As New SelbeRa.Management.DLFormulario
            ' The setting text is converted to Boolean by Visual Basic.
            If Library.Settings.GetSetting("SeldaNia.EncapsulateForms", "true") Then
                Me.ddlForm.DataSource = objForm.List(ValdaRex.Management.Settings.CurrentUser.Id, ValdaRex.Management.Settings.Request.CurrentPage.Area.Id, False, True, True)
            Else
                Me.ddlForm.DataSource = objForm.List(ValdaRex.Management.Settings.CurrentUser.Id, -1, False, True, True)
            End If
            Me.ddlForm.DataTextField = "FOR_C_TITULO"
            Me.ddlForm.DataValueField = "FOR_N_CODIGO"
            Me.ddlForm.DataBind()
            Me.ddlForm.Items.Insert(0, New ListItem(SelbeRa.Management.MngGlossary.GetText("T58"), "-1"))
            ' Clearing leaves the placeholder shown unless the preselection below finds the form.
            Me.ddlForm.ClearSelection()

            ' Obtém informações do tipo de relatório a ser gerado
            Dim objFormModInfoDB As New SelbeRa.Management.DLFormModuloInfo
            Dim objModInfo As New SelbeRa.Structs.confFormModuloInfo
            objModInfo = objFormModInfoDB.GetInfo(DrataVia.Library.Encryption.DecNumber(Request("ModInfoId")), ValdaRex.Management.Settings.CurrentUser.Id)

            ' Pré-seleciona o formulário informado (seleciona o item caso exista)
            If Not Me.ddlForm.Items.FindByValue(objModInfo.FormId) Is Nothing Then
                Me.ddlForm.Items.FindByValue(objModInfo.FormId).Selected = True
            End If
        Catch ex As Exception
            ' Failures are logged, and the combo keeps whatever items were added before the
            ' exception.
            DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Error, "SeldaNia.UI.GeraRelatorio.PopulaComboForm", ex.ToString(), SeldaNia.Management.MngEventCodes.UINewReport, Nothing)
        End Try
    End Sub

    Private Sub ConfigCampos(ByRef parCampo As DataGridItem, ByVal isSensibleField As Boolean)
        If isSensibleField Then
            DirectCast(parCampo.FindControl("chkBusca"), CheckBox).Enabled = False
            DirectCast(parCampo.FindControl("chkBusca"), CheckBox).Checked = False
            DirectCast(parCampo.FindControl("chkRange"), CheckBox).Enabled = False
            DirectCast(parCampo.FindControl("chkRange"), CheckBox).Checked = False
            DirectCast(parCampo.FindControl("chkFiltro"), CheckBox).Enabled = False
            DirectCast(parCampo.FindControl("chkFiltro"), CheckBox).Checked = False
            Exit Sub
        End If

        Select Case parCampo.Cells(0).Text
            Case "TextBox"
                DirectCast(parCampo.FindControl("chkFiltro"), CheckBox).Enabled = False
                ' For example, a TextBox with data type "varchar" loses range, while "int" keeps
                ' it; the comparison ignores case.
                If parCampo.Cells(14).Text.ToUpper() <> "INT" AndAlso parCampo.Cells(14).Text.ToUpper() <> "DATETIME" Then
                    DirectCast(parCampo.FindControl("chkRange"), CheckBox).Enabled = False
                End If
            Case "Combo", "Radio"
                DirectCast(parCampo.FindControl("chkBusca"), CheckBox).Enabled = False
                DirectCast(parCampo.FindControl("chkRange"), CheckBox).Enabled = False
            Case "Chave"
                DirectCast(parCampo.FindControl("chkFiltro"), CheckBox).Enabled = False
                If parCampo.Cells(3).Text = "GUID" OrElse parCampo.Cells(3).Text = "ParentGUID" Then
                    DirectCast(parCampo.FindControl("chkRange"), CheckBox).Enabled = False
                    DirectCast(parCampo.FindControl("chkBusca"), CheckBox).Enabled = True
                End If
            Case "CheckBox"
                DirectCast(parCampo.FindControl("chkFiltro"), CheckBox).Enabled = False
                DirectCast(parCampo.FindControl("chkRange"), CheckBox).Enabled = False
            Case "U"
                DirectCast(parCampo.FindControl("chkFiltro"), CheckBox).Enabled = False
            Case "A"
                DirectCast(parCampo.FindControl("chkFiltro"), CheckBox).Enabled = False
            Case "D"
                DirectCast(parCampo.FindControl("chkFiltro"), CheckBox).Enabled = False
            ' An "E" row has an empty case and falls through to the group insertion with nothing
            ' disabled.
            Case "E"
            Case Else
                Exit Sub
        End Select

        Dim listaGrupo As New ListItem
        listaGrupo.Text = "Todos"
        listaGrupo.Value = ""
        CType(parCampo.FindControl("dplGrupo"), DropDownList).Items.Insert(0, listaGrupo)
    End Sub

    ''' <summary>
    ''' Saves the configuration, then rebuilds the field grid for the current type. Stored filters
    ''' and fields are deleted first when another form was loaded before or the source flag is
    ''' raised. FormId is updated only for form reports. A type other than "F" or "P" shows the E6
    ''' message.
    ''' </summary>
    Private Sub CarregarCampos()
        Me.SalvarConfig()

        'Verifica se houve troca de formulario para que seja apagado todos os filtros que não condizem com o novo form
        If Me.FormId > 0 AndAlso Me.FormId <> Me.ddlForm.SelectedValue OrElse SourceChanged Then
            Dim objFiltro As New DLFiltros

            objFiltro.DelFiltrosReport(Me.ContentId, -1)
            Dim objCampo As New DLCampos
            objCampo.DelCampos(Me.ContentId, ValdaRex.Management.Settings.CurrentUser.Id)
        End If

        If chrTipoRelatorio = "F" Then
            BuscaRelatorioFormulario()
            ' Recorded after the rebuild so the next call compares against this form.
            Me.FormId = Me.ddlForm.SelectedValue
        ElseIf chrTipoRelatorio = "P" Then
            BuscaRelatorioProcedure()
        Else
            Me.lblErro.Visible = True
            Me.lblErro.Text = MngGlossary.GetText("E6")
        End If

    End Sub

    ''' <summary>
    ''' Runs the selected procedure to discover its result columns and saves the report record.
    ''' Parameter values come from the saved record. When no fields are stored yet, or the parameter
    ''' grid's row count differs from the stored field count, the parameters are rewritten from the
    ''' grid and read again. The returned key replaces ContentId, so a new report obtains its key
    ''' here. The procedure grid shows the first result table's columns, or the E8 message when
    ''' there are none.
    ''' </summary>
    Private Sub BuscaRelatorioProcedure()
        Dim strParametros As String = String.Empty
        Dim objreports As New Structs.confReports
        Dim objDLReports As New DLReports
        Dim objDLCampos As New DLCampos
        Dim dtgProcedureData As New DataTable
        Dim dtbCampos As DataTable
        dtbCampos = objDLCampos.List(ContentId)
        strParametros = GetSavedParams(objreports)

        If dtbCampos.Rows.Count = 0 OrElse (dtgParametros.Items.Count > 0 AndAlso dtgParametros.Items.Count <> dtbCampos.Rows.Count) Then
            AtualizaParametrosProcedure()
            strParametros = GetSavedParams(objreports)
        End If

        Dim objDSProcedure As DataSet

        'executa procedure
        objDSProcedure = DLReports.ExecutaProcedure(ddlProcedure.SelectedValue, strParametros, ddlConnection.SelectedItem.Text)
        ' With no result table, dtgProcedureData stays an empty table with no columns, which leads
        ' to the error branch below.
        If objDSProcedure.Tables.Count > 0 Then
            dtgProcedureData = objDSProcedure.Tables(0)
        End If

        objreports.MoiNCodigo = Me.ContentId
        objreports.Parametros = Me.txtParametros.Text
        objreports.Procedure = Me.ddlProcedure.SelectedValue
        objreports.Connection = Me.ddlConnection.SelectedItem.Text
        objreports.Tipo = Me.chrTipoRelatorio
        objreports.Listaedicao = Me.listaacesso.SelectedValues
        objreports.ListaExclusao = Me.ListaAcessoExclusao.SelectedValues
        objreports.Titulo = Me.txttituloreport.Text
        objreports.TituloGrafico = Me.txtTitulo.Text
        objreports.VisualizacaoGrafico = Me.ddlTipoGrafico.SelectedValue
        objreports.ExibeGrafico = Me.chkExibeGraficos.Checked

        If Not String.IsNullOrWhiteSpace(txtLargura.Text) Then
            objreports.LarguraGrafico = txtLargura.Text
        End If
        If Not String.IsNullOrWhiteSpace(txtAltura.Text) Then
            objreports.AlturaGrafico = txtAltura.Text
        End If
        objreports.MostraValoresGrafico = Me.chkMostrarValores.Checked
        If ddlCampoNome.SelectedItem IsNot Nothing Then objreports.CampoNomeGrafico = ddlCampoNome.SelectedItem.Text
        If ddlCampoValor.SelectedItem IsNot Nothing Then objreports.CampoValorGrafico = ddlCampoValor.SelectedItem.Text
        objreports.PosicaoLegendaGrafico = ddlPosicaoLegenda.SelectedValue
        If ddlFuncaoAgrupamento.Items.Count > 0 Then
            objreports.FuncaoAgrupamentoGrafico = Me.ddlFuncaoAgrupamento.SelectedValue
        Else
            objreports.FuncaoAgrupamentoGrafico = -1
        End If
        ' The grouping field is stored only for chart types 0, 1 and 3, and only when a real field
        ' past the placeholder is chosen.
        If (ddlCampoAgrupamento.SelectedItem IsNot Nothing AndAlso objreports.VisualizacaoGrafico = 3) OrElse (objreports.VisualizacaoGrafico = 1 OrElse objreports.VisualizacaoGrafico = 0) Then
            If ddlCampoAgrupamento.SelectedIndex > 0 Then
                objreports.CampoAgrupamento = ddlCampoAgrupamento.SelectedItem.Text
            End If
        End If

        ' Atualiza returns the report key. Assigning it here makes later saves, in this request
        ' and after postback, target the same record.
        ContentId = objDLReports.Atualiza(objreports, ValdaRex.Management.Settings.CurrentUser.Id)
        lblTipoRelatorio.Text = "P"

        Me.dtgCampos.Visible = False
        Me.dtgProcedure.Visible = True
        If dtgProcedureData.Columns.Count > 0 Then
            lblErro.Visible = False
            PopulaGridProcedure(dtgProcedureData, dtbCampos)
        Else
            pnlCampos.Visible = False
            lblErro.Visible = True
            lblErro.Text = MngGlossary.GetText("E8")
        End If
        pnlFiltro.Visible = False

    End Sub

    Private Function GetSavedParams(ByRef confRelatorio As Structs.confReports) As String
        Dim strParametros As String = String.Empty
        confRelatorio = objRelatorioDB.GetInfo(ContentId)

        Dim strParam As String = String.Empty

        If Not IsDBNull(confRelatorio.Parametros) Then
            strParam = If(confRelatorio.Parametros, String.Empty)
        End If
        If Not String.IsNullOrWhiteSpace(strParam) Then
            If strParam.Trim().Split(",").Length >= 1 Then
                Dim arrParametros() As String = strParam.Trim().Split(",")

                For i As Integer = 0 To arrParametros.Length - 1
                    If arrParametros(i).Trim().Split("=").Length >= 2 Then
                        strParametros = strParametros & arrParametros(i).Trim().Split("=")(1) & ", "
                    Else
                        strParametros = strParametros & "null, "
                    End If
                Next
            Else
                strParametros = strParam
            End If
        Else
            SeldaNia.Management.DLFiltrosProcedure.GetProcedureParams(ddlConnection.SelectedValue, Me.ddlProcedure.SelectedValue)
        End If

        If strParametros <> String.Empty AndAlso strParametros <> "null" Then
            strParametros = strParametros.Substring(0, strParametros.LastIndexOf(","))
        End If

        Return strParametros

    End Function

    ''' <summary>
    ''' Turns the result columns into grid rows, one ArrayCampos per column named by its Caption.
    ''' For a DataTable column the Caption defaults to its ColumnName. The stored settings are then
    ''' applied to those rows.
    ''' </summary>
    Private Sub PopulaGridProcedure(pobjdttProcedure As DataTable, pobjdttRelatorio As DataTable)
        Dim intCont As Integer
        ' The upper bound is Count - 1, so the array holds exactly one slot per column.
        Dim arrProcedureCampos(pobjdttProcedure.Columns.Count - 1) As ArrayCampos

        For Each campos As DataColumn In pobjdttProcedure.Columns
            Dim objCampos As New ArrayCampos
            objCampos.Nome = campos.Caption
            arrProcedureCampos(intCont) = objCampos
            intCont = intCont + 1
        Next

        dtgProcedure.DataSource = arrProcedureCampos
        dtgProcedure.DataBind()
        pnlCampos.Visible = True

        PreencheCamposRelatorioProcedure(pobjdttRelatorio)

    End Sub

    ''' <summary>
    ''' For each procedure-grid row, finds the first stored field whose Name equals the column name
    ''' in cell 0. Its visibility, title, group and width are copied into the row, and a nonzero
    ''' CAM_N_VISIBLE checks the box. Rows with no stored field keep their defaults.
    ''' </summary>
    Private Sub PreencheCamposRelatorioProcedure(pobjdttRelatorio As DataTable)
        For Each GridItem As System.Web.UI.WebControls.DataGridItem In dtgProcedure.Items
            Dim objResultado = (From campos In pobjdttRelatorio
                               Select Name = campos.Field(Of String)("Name"),
                                        CAM_C_APELIDO = campos.Field(Of String)("CAM_C_APELIDO"),
                                        CAM_N_VISIBLE = campos.Field(Of Short)("CAM_N_VISIBLE"),
                                        CAM_C_ACESSO = campos.Field(Of String)("CAM_C_ACESSO"),
                                        CAM_N_WIDTH = campos.Field(Of Integer)("CAM_N_WIDTH")).Where(Function(campos) campos.Name = GridItem.Cells(0).Text).FirstOrDefault

            If Not IsNothing(objResultado) Then
                ' Clears any group selection before the stored one is applied.
                CType(GridItem.FindControl("pdplGrupo"), DropDownList).SelectedIndex = -1
                CType(GridItem.FindControl("pchkMostra"), Web.UI.WebControls.CheckBox).Checked = objResultado.CAM_N_VISIBLE
                If Not IsDBNull(objResultado.CAM_C_APELIDO) Then
                    CType(GridItem.FindControl("ptxtTitulo"), Web.UI.WebControls.TextBox).Text = objResultado.CAM_C_APELIDO
                End If
                If Not IsDBNull(objResultado.CAM_C_ACESSO) Then
                    If objResultado.CAM_C_ACESSO = "" Then
                        CType(GridItem.FindControl("pdplGrupo"), DropDownList).ClearSelection()
                    Else
                        CType(GridItem.FindControl("pdplGrupo"), DropDownList).Items.FindByValue(objResultado.CAM_C_ACESSO).Selected = True
                    End If
                End If
                If Not IsDBNull(objResultado.CAM_N_WIDTH) Then
                    CType(GridItem.FindControl("ptxtLargura"), Web.UI.WebControls.TextBox).Text = objResultado.CAM_N_WIDTH.ToString
                End If

            End If
        Next
    End Sub

    ''' <summary>
    ''' Checks the new filter value and records its comparison type. An empty value always fails
    ''' with E1. Form reports are checked by ddlTipoComparacao: "N" needs a number and "D" a date or
    ''' the word "hoje", both matched ignoring case. "M" needs a number but is recorded as "N", and
    ''' any other type accepts only the "=" operator. Procedure reports skip these checks and keep
    ''' type "T".
    ''' </summary>
    Private Function ValidaFiltro() As Boolean
        Me.lblComparador.Visible = False

        strTipoComparador = "T"

        'Valdai o novo filtro
        If Trim(Me.txtComparador.Text) = "" Then
            lblComparador.Text = MngGlossary.GetText("E1")
            lblComparador.Visible = True
            Return False
        ElseIf Me.chrTipoRelatorio = "F" Then
            Dim strAux As String = Me.ddlTipoComparacao.SelectedValue
            If strAux.ToUpper() = "N" Then
                'Valida valor numérico
                strTipoComparador = "N"
                ' A value containing "%%" anywhere passes without being numeric.
                If Not IsNumeric(Me.txtComparador.Text) AndAlso Me.txtComparador.Text.Trim().IndexOf("%%") = -1 Then
                    lblComparador.Text = MngGlossary.GetText("E2")
                    lblComparador.Visible = True
                    Return False
                End If
            ElseIf strAux.ToUpper() = "D" Then
                'Valida valor data
                strTipoComparador = "D"
                ' IsDate follows the pt-BR culture set in IniciaPagina, so day-first input is
                ' accepted.
                If Not IsDate(Me.txtComparador.Text) AndAlso LCase(Trim(Me.txtComparador.Text)) <> "hoje" Then
                    lblComparador.Text = MngGlossary.GetText("E3")
                    lblComparador.Visible = True
                    Return False
                End If
            ElseIf strAux = "M" Then
                'Valida valor numérico
                strTipoComparador = "N"
                If Not IsNumeric(Me.txtComparador.Text) AndAlso Me.txtComparador.Text.Trim().IndexOf("%%") = -1 Then
                    lblComparador.Text = MngGlossary.GetText("E4")
                    lblComparador.Visible = True
                    Return False
                End If
            Else
                If Me.dplOperador.SelectedItem.Text <> "=" Then
                    lblComparador.Text = MngGlossary.GetText("E5")
                    lblComparador.Visible = True
                    Return False
                End If
            End If
        End If

        Return True

    End Function

    ''' <summary>
    ''' Realiza o salvamento das configurações do relatório.
    ''' </summary>
    Private Sub SalvarConfig()

        ' Same source check as the tabs: nothing is saved unless a form past the placeholder or
        ' some procedure item is selected.
        If ddlForm.SelectedIndex <= 0 AndAlso ddlProcedure.SelectedIndex < 0 Then
            lblErro.Text = MngGlossary.GetText("E6")
            lblErro.Visible = True
            Return
        End If

        Try
            If Me.chrTipoRelatorio = "F" Or Me.chrTipoRelatorio = "P" Then
                Dim objConfRelatorio As New Structs.confReports

                objConfRelatorio.ForNCodigo = Me.ddlForm.SelectedValue
                objConfRelatorio.MoiNCodigo = Me.ContentId
                ' The page count defaults to 0 and is taken from the box only when it has text.
                ' Non-numeric text makes the conversion throw, and the Catch turns that into the
                ' E7 message.
                objConfRelatorio.Pagecount = 0

                objConfRelatorio.Parametros = Me.txtParametros.Text
                objConfRelatorio.Procedure = Me.ddlProcedure.SelectedValue
                objConfRelatorio.Connection = Me.ddlConnection.SelectedItem.Text

                If Me.txtPaginacao.Text.Trim <> "" Then
                    objConfRelatorio.Pagecount = Me.txtPaginacao.Text
                End If

                objConfRelatorio.Tipo = Me.chrTipoRelatorio
                objConfRelatorio.Titulo = Me.txttituloreport.Text
                objConfRelatorio.Listaedicao = Me.listaacesso.SelectedValues
                objConfRelatorio.ListaExclusao = Me.ListaAcessoExclusao.SelectedValues
                objConfRelatorio.TituloGrafico = Me.txtTitulo.Text
                objConfRelatorio.VisualizacaoGrafico = Me.ddlTipoGrafico.SelectedValue
                objConfRelatorio.ExibeGrafico = Me.chkExibeGraficos.Checked

                ' The stored record is compared with the new selection. When the form or the
                ' procedure differs, the report's stored fields are deleted and the field grid is
                ' rebound from what remains.
                Dim confOldReport As Structs.confReports = objRelatorioDB.GetInfo(Me.ContentId)

                ' Apaga campos se mudar form ou procedure
                If (confOldReport.ForNCodigo <> objConfRelatorio.ForNCodigo) OrElse (confOldReport.Procedure <> objConfRelatorio.Procedure) Then
                    Dim dtgCampos As New DLCampos
                    Dim dataCampos As DataTable
                    dtgCampos.DelCampos(Me.ContentId, -1)

                    dataCampos = dtgCampos.List(Me.ContentId)
                    Me.dtgCampos.DataSource = dataCampos
                    Me.dtgCampos.DataBind()
                    Me.dplCampos.DataSource = dataCampos
                End If

                If Not String.IsNullOrWhiteSpace(txtLargura.Text) Then
                    objConfRelatorio.LarguraGrafico = txtLargura.Text
                End If
                If Not String.IsNullOrWhiteSpace(txtAltura.Text) Then
                    objConfRelatorio.AlturaGrafico = txtAltura.Text
                End If
                objConfRelatorio.MostraValoresGrafico = Me.chkMostrarValores.Checked
                ' Chart field names are stored by their display text.
                If ddlCampoNome.SelectedItem IsNot Nothing Then objConfRelatorio.CampoNomeGrafico = ddlCampoNome.SelectedItem.Text
                If ddlCampoValor.SelectedItem IsNot Nothing Then objConfRelatorio.CampoValorGrafico = ddlCampoValor.SelectedItem.Text
                objConfRelatorio.PosicaoLegendaGrafico = ddlPosicaoLegenda.SelectedValue
                ' -1 marks that no aggregate function applies because the function list was never
                ' built.
                If ddlFuncaoAgrupamento.Items.Count > 0 Then
                    objConfRelatorio.FuncaoAgrupamentoGrafico = Me.ddlFuncaoAgrupamento.SelectedValue
                Else
                    objConfRelatorio.FuncaoAgrupamentoGrafico = -1
                End If
                ' For example, type 2 never stores a grouping field, while type 3 stores one only
                ' when an item is selected. Index 0 is the placeholder with an empty value, so it
                ' is never stored.
                If (ddlCampoAgrupamento.SelectedItem IsNot Nothing AndAlso objConfRelatorio.VisualizacaoGrafico = 3) OrElse (objConfRelatorio.VisualizacaoGrafico = 1 OrElse objConfRelatorio.VisualizacaoGrafico = 0) Then
                    If ddlCampoAgrupamento.SelectedIndex > 0 Then 'count returns an empty value
                        objConfRelatorio.CampoAgrupamento = ddlCampoAgrupamento.SelectedItem.Text
                    End If

                End If

                objRelatorioDB.Atualiza(objConfRelatorio, ValdaRex.Management.Settings.CurrentUser.Id)
            Else

                DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Warning, "SeldaNia.UI.GeraRelatorio.SalvarConfig", SeldaNia.Management.MngGlossary.GetText("T33") & chrTipoRelatorio, SeldaNia.Management.MngEventCodes.UINewReport, Nothing)
                lblErro.Visible = True
                lblErro.Text = MngGlossary.GetText("E7")
                Exit Sub
            End If
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Error, "SeldaNia.UI.GeraRelatorio.SalvarConfig", ex.ToString(), SeldaNia.Management.MngEventCodes.UINewReport, Nothing)
            lblErro.Visible = True
            lblErro.Text = MngGlossary.GetText("E7")
            Exit Sub
        End Try

        ' Reached only when the save succeeded; every failure path above exits with the message
        ' still shown.
        lblErro.Visible = False

    End Sub

    ''' <summary>
    ''' Rewrites all stored field rows of the report: existing rows are deleted, then one row per
    ''' grid item is added. Form rows take their settings from the dtgCampos controls by cell; empty
    ''' order or width is saved as 0, and Ordem comes from hidden cell 13. Procedure rows take
    ''' title, visibility, group and width from dtgProcedure, with search options 0 and Ordem equal
    ''' to the 1-based grid position. A conversion error stops the loop, logs it and shows E7,
    ''' leaving only the rows written before it.
    ''' </summary>
    Private Sub SalvarCampos()
        Try
            Dim intOrder, intLargura As Integer

            If Me.chrTipoRelatorio = "F" Then
                Dim objConfCampos As Structs.confCampos
                Dim objDBCampos As New DLCampos

                ' Deleting first means rows for fields no longer in the grid disappear as well.
                objDBCampos.DelCampos(Me.ContentId, ValdaRex.Management.Settings.CurrentUser.Id)

                For i As Integer = 0 To Me.dtgCampos.Items.Count - 1

                    If CType(Me.dtgCampos.Items(i).Cells(7).FindControl("txtOrderBy"), TextBox).Text.Trim = "" Then
                        intOrder = 0
                    Else
                        ' Implicit conversion from text to Integer; non-numeric text throws and is
                        ' caught below.
                        intOrder = CType(Me.dtgCampos.Items(i).Cells(7).FindControl("txtOrderBy"), TextBox).Text
                    End If

                    If CType(Me.dtgCampos.Items(i).Cells(8).FindControl("txtLargura"), TextBox).Text.Trim = "" Then
                        intLargura = 0
                    Else
                        intLargura = CType(Me.dtgCampos.Items(i).Cells(8).FindControl("txtLargura"), TextBox).Text
                    End If

                    objConfCampos = New Structs.confCampos
                    objConfCampos.RepNCodigo = Me.ContentId
                    objConfCampos.cAlias = Me.dtgCampos.Items(i).Cells(3).Text
                    objConfCampos.Acesso = CType(Me.dtgCampos.Items(i).Cells(6).FindControl("dplGrupo"), DropDownList).SelectedValue
                    objConfCampos.Width = intLargura
                    objConfCampos.Visible = CType(Me.dtgCampos.Items(i).Cells(4).FindControl("chkMostra"), CheckBox).Checked
                    objConfCampos.Posicao = intOrder
                    objConfCampos.SearchRange = CType(Me.dtgCampos.Items(i).Cells(9).FindControl("chkRange"), CheckBox).Checked
                    objConfCampos.SearchBusca = CType(Me.dtgCampos.Items(i).Cells(10).FindControl("chkBusca"), CheckBox).Checked
                    objConfCampos.SearchFiltro = CType(Me.dtgCampos.Items(i).Cells(11).FindControl("chkFiltro"), CheckBox).Checked
                    objConfCampos.Apelido = CType(Me.dtgCampos.Items(i).Cells(5).FindControl("txtTitulo"), TextBox).Text
                    ' Cell 13 was filled by PopulaGridCampos, so the order survives a save and
                    ' reload.
                    objConfCampos.Ordem = Me.dtgCampos.Items(i).Cells(13).Text
                    objDBCampos.Atualiza(objConfCampos, ddlForm.SelectedValue, ValdaRex.Management.Settings.CurrentUser.Id)

                Next
            ElseIf Me.chrTipoRelatorio = "P" Then
                Dim objDBCampos As New DLCampos
                Dim intId As Integer
                objDBCampos.DelCampos(Me.ContentId, ValdaRex.Management.Settings.CurrentUser.Id)
                For i = 0 To Me.dtgProcedure.Items.Count - 1
                    Dim objConfCampos As New Structs.confCampos
                    Dim chkMostra As CheckBox
                    Dim txtTitulo, txtLargura As TextBox
                    Dim drpGrupo As DropDownList

                    chkMostra = CType(dtgProcedure.Items(i).FindControl("pchkMostra"), Web.UI.WebControls.CheckBox)
                    txtTitulo = CType(dtgProcedure.Items(i).FindControl("ptxtTitulo"), Web.UI.WebControls.TextBox)
                    drpGrupo = CType(dtgProcedure.Items(i).FindControl("pdplGrupo"), Web.UI.WebControls.DropDownList)
                    txtLargura = CType(dtgProcedure.Items(i).FindControl("ptxtLargura"), Web.UI.WebControls.TextBox)

                    ' intId is never assigned, so every procedure row is passed with Id 0.
                    objConfCampos.Id = intId
                    objConfCampos.SearchBusca = 0
                    objConfCampos.RepNCodigo = Me.ContentId
                    objConfCampos.cAlias = Me.dtgProcedure.Items(i).Cells(0).Text
                    objConfCampos.SearchFiltro = 0
                    objConfCampos.Ordem = i + 1
                    objConfCampos.SearchRange = 0
                    ' The null-conditional fallbacks give False or empty text when a row lacks one
                    ' of these controls.
                    objConfCampos.Visible = If(chkMostra?.Checked, False)
                    objConfCampos.Apelido = If(txtTitulo?.Text, String.Empty)
                    objConfCampos.Acesso = If(drpGrupo?.SelectedItem?.Value, String.Empty)

                    Dim txtLarguraValor = If(txtLargura?.Text, String.Empty)
                    If txtLarguraValor = String.Empty Then
                        intLargura = 0
                    Else
                        ' The text is not Nothing here, so it is converted to Integer directly.
                        intLargura = If(txtLargura.Text, "0")
                    End If
                    objConfCampos.Width = intLargura
                    objDBCampos.AtualizaCamposProc(objConfCampos, ValdaRex.Management.Settings.CurrentUser.Id)
                Next
            Else
                DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Warning, "SeldaNia.UI.GeraRelatorio.SalvarCampos", SeldaNia.Management.MngGlossary.GetText("T33") & chrTipoRelatorio, SeldaNia.Management.MngEventCodes.UINewReport, Nothing)
                lblErro.Visible = True
                lblErro.Text = MngGlossary.GetText("E7")
                Exit Sub
            End If
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Error, "SeldaNia.UI.GeraRelatorio.SalvarCampos", ex.ToString(), SeldaNia.Management.MngEventCodes.UINewReport, Nothing)
            lblErro.Visible = True
            lblErro.Text = MngGlossary.GetText("E7")
            Exit Sub
        End Try

    End Sub

    ''' <summary>
    ''' Returns every role from the role manager, passing Nothing or 0 for each list argument; no
    ''' method in this class calls it.
    ''' </summary>
    Public Function PopulaComboGrupos() As IEnumerable(Of DrataVia.Objects.Interfaces.IRole)
        'retorna todos os grupos disponíveis
        Return DrataVia.AccessManagement.RoleManager.RoleManagement.ListRoles(Nothing, Nothing, 0, 0, Nothing)
    End Function

    ''' <summary>
    ''' Binds the procedure names of the selected connection alias. When there are none, a single
    ''' item with value -1 and a message is added, so the combo still has an item at index 0.
    ''' </summary>
    Private Sub PreencheComboProcedure()

        'List dos Procedures de um determinado Banco de Dados
        Dim objlstProcedure As List(Of String) = objRelatorioDB.LisaProceduresBanco(ddlConnection.SelectedValue)

        Me.ddlProcedure.DataSource = objlstProcedure
        Me.ddlProcedure.DataBind()
        If ddlProcedure.Items.Count > 0 Then
            PreencheLabelParametros()
        Else
            ddlProcedure.Items.Add(New ListItem("Não existem procedures para esse banco de dados", -1))
        End If
    End Sub

    ''' <summary>
    ''' Rebinds ddlProcedure from a fresh listing for the same connection.
    ''' </summary>
    Private Sub PreencheLabelParametros()
        Dim objlstProcedure As List(Of String) = objRelatorioDB.LisaProceduresBanco(ddlConnection.SelectedValue)
        Me.ddlProcedure.DataSource = objlstProcedure
        Me.ddlProcedure.DataBind()
    End Sub

    ''' <summary>
    ''' Verifica se o selection do tipo de relatório é de formulário
    ''' </summary>
    Private Sub VerificaTipoFormulario(Optional onload As Boolean = False)
        If rdbFormulario.Checked Then
            If Not onload Then
                If ddlProcedure.Items.Count > 0 Then
                    ddlProcedure.ClearSelection()
                    ddlProcedure.SelectedIndex = 0
                End If
                If ddlConnection.Items.Count > 0 Then
                    ddlConnection.ClearSelection()
                    ddlConnection.SelectedIndex = 0
                End If
            End If
            pnlFormulario.Visible = True
            pnlProcedure.Visible = False
            chrTipoRelatorio = "F"
            pnlParametros.Visible = False
            pnlFiltro.Visible = True
            Me.navegacao.Tabs(1).Text = MngGlossary.GetText("T15")
        Else
            chrTipoRelatorio = "P"
            If Not onload Then
                If ddlForm.Items.Count > 0 Then
                    ddlForm.ClearSelection()
                    ddlForm.SelectedIndex = 0
                End If
                If ddlProcedure.Items.Count = 0 Then
                    PreencheComboProcedure()
                End If

            End If
            pnlFormulario.Visible = False
            pnlProcedure.Visible = True

            pnlParametros.Visible = True
            pnlFiltro.Visible = False
            Me.navegacao.Tabs(1).Text = MngGlossary.GetText("A4")
        End If
        rdbProcedure.Checked = Not rdbFormulario.Checked
    End Sub

    ''' <summary>
    ''' Binds the procedure's parameter metadata to dtgParametros and fills each row's value box.
    ''' The value starts from the procedure default in cell 2, then takes the saved value at the
    ''' same position when its name matches cell 0, ignoring case and spaces. Stored titles and
    ''' filter flags come from the DLFiltrosProcedure rows by the same index. With
    ''' pblnValidatorParametros True, parameters without a default get a required-field validator. A
    ''' procedure with no parameters shows the A5 message instead.
    ''' </summary>
    Private Sub BindParametros(pblnValidatorParametros As Boolean)
        Try
            Dim ArrParametros As SeldaNia.Structs.ConfFiltrosProcedureParametros()
            ' Parameter metadata comes from the connection alias and procedure selected now, not
            ' from the saved record.
            ArrParametros = SeldaNia.Management.DLFiltrosProcedure.GetProcedureParams(Me.ddlConnection.SelectedValue, Me.ddlProcedure.SelectedValue)
            'Caso não existam parametros para a procedure, mostra mensagem e esconde grid de parametros
            If ArrParametros.Length > 0 Then
                Dim dtbParametros As DataTable
                dtbParametros = SeldaNia.Management.DLFiltrosProcedure.List(Me.ContentId)
                Me.dtgParametros.DataSource = ArrParametros
                Me.dtgParametros.DataBind()
                Dim objReportTipo As New Structs.confReports
                Dim strParametrosSalvos() As String

                ' A missing record or null list gives an empty string, which splits into one empty
                ' entry.
                strParametrosSalvos = If(objRelatorioDB.GetInfo(Me.ContentId)?.Parametros, String.Empty).Split(",")

                Dim intCont As Integer = 0
                For Each dtgItem As DataGridItem In Me.dtgParametros.Items

                    Dim txtValorDefault As TextBox
                    'pegando o valor digitado pelo usuário
                    txtValorDefault = dtgItem.Cells(5).FindControl("ptxtValorDefault")
                    ' DataGrid bound columns render an empty value as "&nbsp;", so this row is a
                    ' parameter with no default.
                    If dtgItem.Cells(2).Text = "&nbsp;" Then
                        If pblnValidatorParametros Then
                            'Configurar validator
                            Dim validator As New RequiredFieldValidator
                            ' The validator is added to the row's control tree for this response
                            ' only.
                            validator.ControlToValidate = txtValorDefault.ID
                            ' The glossary text's "%%PARAM%%" token is replaced with the
                            ' upper-case parameter name.
                            validator.ErrorMessage = Management.MngGlossary.GetText("A1").Replace("%%PARAM%%", dtgItem.Cells(0).Text.ToUpper())
                            validator.Display = ValidatorDisplay.Dynamic
                            validator.Text = "*"
                            dtgItem.Cells(5).Controls.Add(validator)
                        End If

                    ElseIf dtgItem.Cells(2).Text.ToUpper() <> "NULL" AndAlso dtgItem.Cells(2).Text.ToUpper() <> "&NBSP;" AndAlso dtgItem.Cells(2).Text <> "''" Then
                        ' Surrounding single quotes are stripped, so a default of 'abc' shows as
                        ' abc. NULL and '' defaults give an empty box.
                        Dim strValue As String = dtgItem.Cells(2).Text

                        'Normalizing string removing any sort of single quote around string.
                        strValue = strValue.Trim()

                        If strValue.StartsWith("'") AndAlso strValue.EndsWith("'") Then
                            strValue = strValue.Remove(0, 1)
                            strValue = strValue.Remove(strValue.Length - 1, 1)
                        End If
                        txtValorDefault.Text = strValue
                    Else
                        txtValorDefault.Text = String.Empty
                    End If

                    Dim v As New CustomValidator
                    v = dtgItem.Cells(5).FindControl("cvValidator")
                    ' Saved entries are matched by position: entry i is compared only with row i.
                    ' For example, with saved "@id=5, @nome=Abc", row 0 named "@id" gets 5 and row
                    ' 1 gets Abc. The value keeps its original case because it is split from the
                    ' untrimmed entry.
                    If intCont < strParametrosSalvos.Length Then
                        If strParametrosSalvos(intCont).Trim().ToUpper().Split("=").Length > 1 Then

                            If dtgItem.Cells(0).Text.Trim().ToUpper() = strParametrosSalvos(intCont).Trim().ToUpper().Split("=")(0) Then
                                If strParametrosSalvos.Length >= 1 Then
                                    If strParametrosSalvos(intCont).Trim().Split("=").Length >= 2 Then
                                        txtValorDefault.Text = strParametrosSalvos(intCont).Split("=")(1)
                                    End If
                                End If
                                If dtbParametros.Rows.Count > 0 Then
                                    CType(dtgItem.Cells(4).FindControl("ptxtTitulo"), TextBox).Text = dtbParametros.Rows(intCont)("FIP_C_TITULO").ToString
                                    CType(dtgItem.Cells(3).FindControl("pchkFiltro"), CheckBox).Checked = Convert.ToBoolean(dtbParametros.Rows(intCont)("FIP_B_FILTRO"))
                                End If
                            End If
                        Else
                            ' An entry without "=" can only match by name and has no value to
                            ' copy, so only the title and filter flag are applied.
                            If dtgItem.Cells(0).Text.Trim().ToUpper() = strParametrosSalvos(intCont).Trim().ToUpper() Then
                                If strParametrosSalvos.Length >= 1 Then
                                    If strParametrosSalvos(intCont).Trim().Split("=").Length >= 2 Then
                                        txtValorDefault.Text = strParametrosSalvos(intCont).Split("=")(1)
                                    End If
                                End If
                                If dtbParametros.Rows.Count > 0 Then
                                    CType(dtgItem.Cells(4).FindControl("ptxtTitulo"), TextBox).Text = dtbParametros.Rows(intCont)("FIP_C_TITULO").ToString
                                    CType(dtgItem.Cells(3).FindControl("pchkFiltro"), CheckBox).Checked = Convert.ToBoolean(dtbParametros.Rows(intCont)("FIP_B_FILTRO"))
                                End If
                            End If

                        End If
                    End If

                    ' Applies type-specific input behaviour to the value box using the text chosen
                    ' above.
                    PrepareTypedTextBox(txtValorDefault, dtgItem.Cells(1).Text.ToUpper(), txtValorDefault.Text)
                    intCont = intCont + 1
                Next
            Else
                Me.lblErro.Visible = False
                Me.pnlParamErro.Visible = True
                Me.lblErrosParametros.Text = MngGlossary.GetText("A5")

            End If

        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Error, "SeldaNia.UI.GeraRelatorio.SalvarCampos", ex.ToString(), SeldaNia.Management.MngEventCodes.UINewReport, Nothing)
        End Try
    End Sub

    Private Function AtualizaParametrosProcedure() As Boolean
        Dim blnValidaParams As Boolean = True
        Dim strParametros As String = String.Empty
        Dim objreports As New Structs.confReports
        Dim objFiltrosProcedure As New DLFiltrosProcedure
        Dim objConfFiltroProc As New SeldaNia.Structs.ConfFiltrosProcedure

        Try
            ' Every date parameter is checked before the stored filters are deleted.
            If Not DatasParametrosValidas() Then
                Return False
            End If

            'apaga os filtros da procedure
            objFiltrosProcedure.DelProcedureFiltro(Me.ContentId)

            objFiltrosProcedure.DelProcedureReport(Me.ContentId, ddlProcedure.SelectedValue)

            For Each dtgItem As DataGridItem In dtgParametros.Items

                Dim auxValidator As New CustomValidator

                Dim chkFiltro As CheckBox = dtgItem.FindControl("pchkFiltro")
                Dim txtTitulo As TextBox = dtgItem.FindControl("ptxtTitulo")
                Dim txtValorDefault As TextBox = dtgItem.FindControl("ptxtValorDefault")

                blnValidaParams = True
                'preenchendo os parametros a ser salvos
                If txtValorDefault.Text.Trim() <> String.Empty Then
                    strParametros = strParametros + dtgItem.Cells(0).Text + "=" + txtValorDefault.Text + ", "
                Else
                    If dtgItem.Cells(2).Text.ToUpper() <> "NULL" AndAlso dtgItem.Cells(2).Text.ToUpper() <> "&NBSP;" AndAlso dtgItem.Cells(2).Text <> "''" Then
                        strParametros = strParametros + dtgItem.Cells(2).Text + ", "
                    ElseIf chkFiltro.Checked Then
                        strParametros = strParametros + dtgItem.Cells(0).Text + ", "
                    Else
                        strParametros = strParametros + "null, "
                    End If
                End If

                If dtgItem.Cells(2).Text.ToUpper() = "&NBSP;" OrElse dtgItem.Cells(2).Text <> "''" Then
                    objConfFiltroProc.ParametroNulo = True
                Else
                    objConfFiltroProc.ParametroNulo = False
                End If


                objConfFiltroProc.Id = Me.ContentId
                objConfFiltroProc.Filtro = chkFiltro.Checked
                objConfFiltroProc.Parametro = dtgItem.Cells(0).Text
                objConfFiltroProc.ParametroTipo = dtgItem.Cells(1).Text
                objConfFiltroProc.ParametroValor = txtValorDefault.Text.Trim()
                If txtTitulo.Text <> String.Empty Then
                    objConfFiltroProc.Titulo = txtTitulo.Text
                Else
                    ' Without a typed title, the parameter name minus "@" is used, so "@id" is
                    ' titled "id".
                    objConfFiltroProc.Titulo = dtgItem.Cells(0).Text.Replace("@", "")
                End If

                'inserindo cada parametro no banco de dados
                objFiltrosProcedure.Add(objConfFiltroProc)
            Next
            'removendo a última vírgula
            If strParametros <> String.Empty Then
                ' Cuts the trailing ", " left by the loop.
                strParametros = strParametros.Substring(0, strParametros.LastIndexOf(","))
            End If
            'Atualiza dado relatório
            txtParametros.Text = strParametros

            Dim objDLReports As New DLReports
            Dim objConfReport As New Structs.confReports

            objConfReport.MoiNCodigo = Me.ContentId
            objConfReport.ForNCodigo = Me.ddlForm.SelectedValue
            objConfReport.Parametros = strParametros
            objConfReport.Procedure = Me.ddlProcedure.SelectedValue
            objConfReport.Connection = Me.ddlConnection.SelectedItem.Text
            objConfReport.Tipo = Me.chrTipoRelatorio
            objConfReport.Listaedicao = Me.listaacesso.SelectedValues
            objConfReport.ListaExclusao = Me.ListaAcessoExclusao.SelectedValues
            objConfReport.Titulo = Me.txttituloreport.Text
            objConfReport.TituloGrafico = Me.txtTitulo.Text
            objConfReport.VisualizacaoGrafico = Me.ddlTipoGrafico.SelectedValue
            objConfReport.ExibeGrafico = Me.chkExibeGraficos.Checked

            ' A blank box saves 0; otherwise the text is converted to a number.
            objConfReport.Pagecount = If(String.IsNullOrWhiteSpace(Me.txtPaginacao.Text), 0, Me.txtPaginacao.Text)

            If Not String.IsNullOrWhiteSpace(txtLargura.Text) Then
                objConfReport.LarguraGrafico = txtLargura.Text
            End If
            If Not String.IsNullOrWhiteSpace(txtAltura.Text) Then
                objConfReport.AlturaGrafico = txtAltura.Text
            End If
            objConfReport.MostraValoresGrafico = Me.chkMostrarValores.Checked
            If ddlCampoNome.SelectedItem IsNot Nothing Then objConfReport.CampoNomeGrafico = ddlCampoNome.SelectedItem.Text
            If ddlCampoValor.SelectedItem IsNot Nothing Then objConfReport.CampoValorGrafico = ddlCampoValor.SelectedItem.Text
            objConfReport.PosicaoLegendaGrafico = ddlPosicaoLegenda.SelectedValue
            If ddlFuncaoAgrupamento.Items.Count > 0 Then
                objConfReport.FuncaoAgrupamentoGrafico = Me.ddlFuncaoAgrupamento.SelectedValue
            Else
                objConfReport.FuncaoAgrupamentoGrafico = -1
            End If
            If (ddlCampoAgrupamento.SelectedItem IsNot Nothing AndAlso objConfReport.VisualizacaoGrafico = 3) OrElse (objConfReport.VisualizacaoGrafico = 1 OrElse objConfReport.VisualizacaoGrafico = 0) Then
                If ddlCampoAgrupamento.SelectedIndex > 0 Then 'count returns an empty value
                    objConfReport.CampoAgrupamento = ddlCampoAgrupamento.SelectedItem.Text
                End If
            End If

            objDLReports.Atualiza(objConfReport, ValdaRex.Management.Settings.CurrentUser.Id)

            Return blnValidaParams
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Error, "SeldaNia.UI.GeraRelatorio.SalvarCampos", ex.ToString(), SeldaNia.Management.MngEventCodes.UINewReport, Nothing)
            ' A failure shows E7 and falls through to return False, so btnOk_Click keeps the
            ' dialog open on the parameter tab.
            lblErro.Visible = True
            lblErro.Text = MngGlossary.GetText("E7")
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Checks every DATETIME or DATE parameter whose box is not empty with Date.TryParse under the
    ''' current culture. Each failing one gets its cvValidator marked invalid, with the E3 message
    ''' and a "*" marker. The loop does not stop at the first failure, so all bad dates are flagged
    ''' in one pass.
    ''' </summary>
    Private Function DatasParametrosValidas() As Boolean
        Dim blnValido As Boolean = True
        For Each dtgItem As DataGridItem In dtgParametros.Items
            Dim txtValor As TextBox = dtgItem.FindControl("ptxtValorDefault")
            Dim strTipo As String = dtgItem.Cells(1).Text.ToUpper()
            Dim dataValida As Date
            If (strTipo = "DATETIME" OrElse strTipo = "DATE") AndAlso txtValor.Text <> String.Empty AndAlso Not Date.TryParse(txtValor.Text, dataValida) Then
                Dim validator As CustomValidator = dtgItem.FindControl("cvValidator")
                validator.IsValid = False
                validator.Visible = True
                validator.ErrorMessage = MngGlossary.GetText("E3")
                validator.Text = "*"
                blnValido = False
            End If
        Next
        Return blnValido
    End Function

#Region "Set control data type"
    ''' <summary>
    ''' Does nothing when the box is missing. A non-blank value is written into the box first; a
    ''' blank value leaves the current text.
    ''' </summary>
    Private Sub PrepareTypedTextBox(txt As TextBox, fieldType As String, value As String)
        If txt IsNot Nothing Then
            If Not String.IsNullOrWhiteSpace(value) Then
                txt.Text = value
            End If

            ' Types are compared ignoring case; any type other than the numeric and date ones
            ' listed gets no extra behaviour.
            Select Case fieldType.ToUpperInvariant()
                Case "INT", "INTEGER", "NUMERIC"
                    ' Valida_Numeros essa função está implementada no arquivo application.js
                    txt.Attributes.Add("onkeypress", "Valida_Numeros();")
                Case "DATETIME", "DATE"
                    ' Seta tamanho maxino do campo para 10 caracteres
                    txt.MaxLength = 10
                    ' Makes the browser render a date input, whose value uses the year-month-day
                    ' form produced below.
                    txt.Attributes.Add("type", "date")
                    '' Converte a value que esta no formato dd/MM/yyyy para o formato yyyy-MM-dd, pois o mesmo é exigido no formato  yyyy-MM-dd
                    Dim valueAsDate As DateTime
                    ' Text that does not parse is left as it is.
                    If Not String.IsNullOrWhiteSpace(value) AndAlso DateTime.TryParse(value, valueAsDate) Then
                        txt.Text = valueAsDate.ToString("yyyy-MM-dd")
                    End If
            End Select
        End If
    End Sub
#End Region

#Region "Gráficos"
    ''' <summary>
    ''' Fills the three chart combos with the same stored field names. Index 0 of the grouping list
    ''' is a placeholder with an empty value, and index 0 of the value list is "count()". Other
    ''' methods therefore treat SelectedIndex &gt; 0 as a real field. With no table, the lists stay
    ''' empty and get no placeholders.
    ''' </summary>
    Private Sub LoadChartDropDowns(campos As DataTable)
        ddlCampoAgrupamento.Items.Clear()
        ddlCampoNome.Items.Clear()
        ddlCampoValor.Items.Clear()

        ddlCampoAgrupamento.Visible = True

        If Not campos Is Nothing Then
            For Each linha As DataRow In campos.Rows
                Dim campo As String = linha.Field(Of String)("Name")
                ddlCampoNome.Items.Add(campo)
                ddlCampoAgrupamento.Items.Add(campo)
                ddlCampoValor.Items.Add(campo)
            Next

            ddlCampoAgrupamento.Items.Insert(0, New ListItem(MngGlossary.GetText("T1"), String.Empty))
            ddlCampoValor.Items.Insert(0, New ListItem(MngGlossary.GetText("T57"), "count()"))
        End If
    End Sub

    ''' <summary>
    ''' Takes the names from result columns instead. Every column is offered for name and grouping,
    ''' but only numeric columns are offered for value, and the grouping combo is hidden.
    ''' </summary>
    Private Sub LoadChartDropDownsWithColumnNames(dtbDados As DataTable)
        ddlCampoAgrupamento.Items.Clear()
        ddlCampoNome.Items.Clear()
        ddlCampoValor.Items.Clear()

        ddlCampoAgrupamento.Visible = False

        If Not dtbDados Is Nothing Then
            For Each column As DataColumn In dtbDados.Columns
                ddlCampoNome.Items.Add(column.ColumnName)
                ddlCampoAgrupamento.Items.Add(column.ColumnName)

                ' TypeCode maps the column's .NET type to a single code, so all integer and
                ' floating types can be tested in one Case.
                Dim dataType = System.Type.GetTypeCode(dtbDados.Columns(column.ColumnName).DataType)

                Select Case dataType
                    Case TypeCode.Decimal, TypeCode.Double, TypeCode.Int16, TypeCode.Int32, TypeCode.Int64, TypeCode.Single, TypeCode.UInt16, TypeCode.UInt32, TypeCode.UInt64
                        ddlCampoValor.Items.Add(column.ColumnName)
                End Select
            Next

            ddlCampoAgrupamento.Items.Insert(0, New ListItem(MngGlossary.GetText("T1"), String.Empty))
            ddlCampoValor.Items.Insert(0, New ListItem(MngGlossary.GetText("T57"), "count()"))
        End If
    End Sub

    ''' <summary>
    ''' Has no Handles clause, so it runs only when the control declaration names it. It rebuilds
    ''' the aggregate-function list from scratch each time; choosing "count()" at index 0 hides the
    ''' list.
    ''' </summary>
    Protected Sub ddlValue_SelectedIndexChanged(sender As Object, e As System.EventArgs)
        Me.ddlFuncaoAgrupamento.Items.Clear()
        If ddlCampoValor.SelectedIndex > 0 Then
            Me.pnlFuncaoAgrupamento.Visible = True
            Me.ddlFuncaoAgrupamento.Items.Insert(0, New ListItem(MngGlossary.GetText("T53"), "0"))
            Me.ddlFuncaoAgrupamento.Items.Insert(1, New ListItem(MngGlossary.GetText("T54"), "1"))
            Me.ddlFuncaoAgrupamento.Items.Insert(2, New ListItem(MngGlossary.GetText("T55"), "2"))
            Me.ddlFuncaoAgrupamento.Items.Insert(3, New ListItem(MngGlossary.GetText("T56"), "3"))
        Else
            Me.pnlFuncaoAgrupamento.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Also has no Handles clause. Chart types "2" and "4" hide the grouping combo and reset it to
    ''' its empty placeholder, so a hidden grouping is not saved.
    ''' </summary>
    Protected Sub ddlTipo_SelectedIndexChanged(sender As Object, e As EventArgs)
        ddlCampoAgrupamento.Visible = Not ddlTipoGrafico.SelectedValue.Equals("4", StringComparison.OrdinalIgnoreCase) AndAlso Not ddlTipoGrafico.SelectedValue.Equals("2", StringComparison.OrdinalIgnoreCase)

        If Not ddlCampoAgrupamento.Visible Then
            ddlCampoAgrupamento.SelectedIndex = 0
        End If
    End Sub

    ''' <summary>
    ''' Both selection changes flag a new source, so CarregarCampos drops the old fields and
    ''' filters.
    ''' </summary>
    Protected Sub ddlProcedure_SelectedIndexChanged(sender As Object, e As EventArgs)
        Me.SourceChanged = True
    End Sub

    Protected Sub ddlForm_SelectedIndexChanged(sender As Object, e As EventArgs)
        Me.SourceChanged = True
    End Sub

    Private Sub chkExibeGraficos_CheckedChanged(sender As Object, e As EventArgs) Handles chkExibeGraficos.CheckedChanged
        If chkExibeGraficos.Checked Then
            Me.pnlGraficos.Visible = True
        Else
            Me.pnlGraficos.Visible = False
        End If
    End Sub
#End Region

#End Region

#Region "Métodos Aninhados"
    ''' <summary>
    ''' Bundles the base view state with the page's own properties. It must stay Serializable, and
    ''' so must every property type including the DataTable, because view state serializes the whole
    ''' object.
    ''' </summary>
    <Serializable()>
    Public Class MyPageState
        Public Property BaseState As Object 'used to keep original viewstate object.
        Public Property Dados As DataTable  'to keep our new data table.
        Public Property ContentId As Integer
        Public Property FormId As Integer
        Public Property SourceChanged As Boolean
        Public Property chrTipoRelatorio As Char
    End Class

    ''' <summary>
    ''' Row object for the procedure field grid. Nome is typed Object but stored as String, so any
    ''' assigned value is converted to text.
    ''' </summary>
    Private Class ArrayCampos
        Private strNome As String

        Public Property Nome As Object
            Get
                Return strNome
            End Get
            Set(value As Object)
                strNome = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Indexes of the tab strip and multipage. The values are compared with navegacao.SelectedIndex
    ''' and assigned to radMultiPage.SelectedIndex, so they must follow the tab order.
    ''' </summary>
    Private Enum enmAbas
        Configuracoes = 0
        ParametroFiltros = 1
        Campos = 2
        Gráficos = 3
    End Enum
#End Region

End Class
