Option Strict On
Option Explicit On


Partial Public Class WFAreaTrabalho1

    '''<summary>
    '''Controle Head1.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificações, mova a declaração das variáveis do arquivo de design ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents Head1 As Global.System.Web.UI.HtmlControls.HtmlHead

    '''<summary>
    '''Controle form1.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificações, mova a declaração das variáveis do arquivo de design ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''Controle ScriptManager1.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificações, mova a declaração das variáveis do arquivo de design ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents ScriptManager1 As Global.System.Web.UI.ScriptManager

    '''<summary>
    '''Controle EditorManager1.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificações, mova a declaração das variáveis do arquivo de design ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents EditorManager1 As Global.DrataVia.ValdaRex.Controls.Content.EditorManager

    '''<summary>
    '''Controle lbltitle.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificações, mova a declaração das variáveis do arquivo de design ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents lbltitle As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle tbConfig.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificações, mova a declaração das variáveis do arquivo de design ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents tbConfig As Global.Telerik.Web.UI.RadTabStrip

    '''<summary>
    '''Controle configPages.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificações, mova a declaração das variáveis do arquivo de design ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents configPages As Global.Telerik.Web.UI.RadMultiPage

    '''<summary>
    '''Controle Campos.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificações, mova a declaração das variáveis do arquivo de design ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents Campos As Global.Telerik.Web.UI.RadPageView

    '''<summary>
    '''Controle pnlcampos.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificações, mova a declaração das variáveis do arquivo de design ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents pnlcampos As Global.System.Web.UI.UpdatePanel

    '''<summary>
    '''Controle grdCampos.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificações, mova a declaração das variáveis do arquivo de design ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents grdCampos As Global.Telerik.Web.UI.RadGrid

    '''<summary>
    '''Controle Listagem.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificações, mova a declaração das variáveis do arquivo de design ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents Listagem As Global.Telerik.Web.UI.RadPageView

    '''<summary>
    '''Controle lblTitListagem.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificações, mova a declaração das variáveis do arquivo de design ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblTitListagem As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle chkExport.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificações, mova a declaração das variáveis do arquivo de design ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents chkExport As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''Controle tdExportHistory.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificações, mova a declaração das variáveis do arquivo de design ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents tdExportHistory As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''Controle chkExportHistory.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificações, mova a declaração das variáveis do arquivo de design ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents chkExportHistory As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''Controle chkCustom.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificações, mova a declaração das variáveis do arquivo de design ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents chkCustom As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''Controle chkExclusao.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificações, mova a declaração das variáveis do arquivo de design ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents chkExclusao As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''Controle chkPriorityInbox.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificações, mova a declaração das variáveis do arquivo de design ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents chkPriorityInbox As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''Controle chkPriorityObs.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificações, mova a declaração das variáveis do arquivo de design ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents chkPriorityObs As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''Controle chkImportant.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificações, mova a declaração das variáveis do arquivo de design ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents chkImportant As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''Controle chkVinculo.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificações, mova a declaração das variáveis do arquivo de design ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents chkVinculo As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''Controle chkExec.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificações, mova a declaração das variáveis do arquivo de design ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents chkExec As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''Controle lblTamPagina.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificações, mova a declaração das variáveis do arquivo de design ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblTamPagina As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle txtTamPagina.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificações, mova a declaração das variáveis do arquivo de design ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents txtTamPagina As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Controle vlTamPagina.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificações, mova a declaração das variáveis do arquivo de design ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents vlTamPagina As Global.System.Web.UI.WebControls.RegularExpressionValidator

    '''<summary>
    '''Controle lblIntervalo.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificações, mova a declaração das variáveis do arquivo de design ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblIntervalo As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle txtIntervalo.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificações, mova a declaração das variáveis do arquivo de design ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents txtIntervalo As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Controle vlIntervalo.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificações, mova a declaração das variáveis do arquivo de design ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents vlIntervalo As Global.System.Web.UI.WebControls.RegularExpressionValidator

    '''<summary>
    '''Controle lblLargura.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificações, mova a declaração das variáveis do arquivo de design ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblLargura As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle txtLargura.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificações, mova a declaração das variáveis do arquivo de design ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents txtLargura As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Controle vlLargura.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificações, mova a declaração das variáveis do arquivo de design ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents vlLargura As Global.System.Web.UI.WebControls.RegularExpressionValidator

    '''<summary>
    '''Controle lblAltura.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificações, mova a declaração das variáveis do arquivo de design ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblAltura As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle txtAltura.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificações, mova a declaração das variáveis do arquivo de design ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents txtAltura As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Controle vlAltura.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificações, mova a declaração das variáveis do arquivo de design ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents vlAltura As Global.System.Web.UI.WebControls.RegularExpressionValidator

    '''<summary>
    '''Controle lblTitInbox.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificações, mova a declaração das variáveis do arquivo de design ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblTitInbox As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle chkLote.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificações, mova a declaração das variáveis do arquivo de design ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents chkLote As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''Controle lblTitMeusObs.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificações, mova a declaração das variáveis do arquivo de design ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblTitMeusObs As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle chkFinalizados.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificações, mova a declaração das variáveis do arquivo de design ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents chkFinalizados As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''Controle chkGroupItems.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificações, mova a declaração das variáveis do arquivo de design ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents chkGroupItems As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''Controle lblSort.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificações, mova a declaração das variáveis do arquivo de design ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblSort As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle lblSortColumn.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificações, mova a declaração das variáveis do arquivo de design ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblSortColumn As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle ddlSortColumn.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificações, mova a declaração das variáveis do arquivo de design ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents ddlSortColumn As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''Controle chkDescending.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificações, mova a declaração das variáveis do arquivo de design ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents chkDescending As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''Controle Agrupamentos.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificações, mova a declaração das variáveis do arquivo de design ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents Agrupamentos As Global.Telerik.Web.UI.RadPageView

    '''<summary>
    '''Controle lblTitPaineis.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificações, mova a declaração das variáveis do arquivo de design ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblTitPaineis As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle lblpaineis.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificações, mova a declaração das variáveis do arquivo de design ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblpaineis As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle chkShowInbox.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificações, mova a declaração das variáveis do arquivo de design ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents chkShowInbox As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''Controle chkShowMyItems.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificações, mova a declaração das variáveis do arquivo de design ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents chkShowMyItems As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''Controle chkShowOutlook.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificações, mova a declaração das variáveis do arquivo de design ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents chkShowOutlook As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''Controle lblCarregamento.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificações, mova a declaração das variáveis do arquivo de design ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblCarregamento As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle lstCarregamento.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificações, mova a declaração das variáveis do arquivo de design ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents lstCarregamento As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''Controle lblTitGroups.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificações, mova a declaração das variáveis do arquivo de design ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblTitGroups As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle chkGroupParent.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificações, mova a declaração das variáveis do arquivo de design ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents chkGroupParent As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''Controle chkGroupProcess.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificações, mova a declaração das variáveis do arquivo de design ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents chkGroupProcess As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''Controle chkGroupSLAP.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificações, mova a declaração das variáveis do arquivo de design ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents chkGroupSLAP As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''Controle chkGroupSLAS.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificações, mova a declaração das variáveis do arquivo de design ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents chkGroupSLAS As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''Controle lblFieldGroup.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificações, mova a declaração das variáveis do arquivo de design ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblFieldGroup As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle ddlGroupFields.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificações, mova a declaração das variáveis do arquivo de design ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents ddlGroupFields As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''Controle lblMarkerGroup.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificações, mova a declaração das variáveis do arquivo de design ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblMarkerGroup As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle ddlGroupMarkers.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificações, mova a declaração das variáveis do arquivo de design ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents ddlGroupMarkers As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''Controle hidden1.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificações, mova a declaração das variáveis do arquivo de design ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents hidden1 As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''Controle hidden2.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificações, mova a declaração das variáveis do arquivo de design ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents hidden2 As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''Controle lblFormaVisualizacao.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificações, mova a declaração das variáveis do arquivo de design ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblFormaVisualizacao As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle ddlFormaVisualizacao.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificações, mova a declaração das variáveis do arquivo de design ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents ddlFormaVisualizacao As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''Controle Filtros.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificações, mova a declaração das variáveis do arquivo de design ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents Filtros As Global.Telerik.Web.UI.RadPageView

    '''<summary>
    '''Controle lblSearchType.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificações, mova a declaração das variáveis do arquivo de design ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblSearchType As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle chkBasicSearch.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificações, mova a declaração das variáveis do arquivo de design ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents chkBasicSearch As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''Controle chkAdvancedSearch.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificações, mova a declaração das variáveis do arquivo de design ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents chkAdvancedSearch As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''Controle UpdatePanel1.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificações, mova a declaração das variáveis do arquivo de design ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents UpdatePanel1 As Global.System.Web.UI.UpdatePanel

    '''<summary>
    '''Controle lblFilterProcess.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificações, mova a declaração das variáveis do arquivo de design ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblFilterProcess As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle ddlFilterProcess.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificações, mova a declaração das variáveis do arquivo de design ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents ddlFilterProcess As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''Controle lblFilterStep.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificações, mova a declaração das variáveis do arquivo de design ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblFilterStep As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle selStepFilter.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificações, mova a declaração das variáveis do arquivo de design ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents selStepFilter As Global.System.Web.UI.WebControls.RadioButtonList

    '''<summary>
    '''Controle ddlFilterStepProcess.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificações, mova a declaração das variáveis do arquivo de design ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents ddlFilterStepProcess As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''Controle ddlFilterSteps.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificações, mova a declaração das variáveis do arquivo de design ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents ddlFilterSteps As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''Controle btnAddStep.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificações, mova a declaração das variáveis do arquivo de design ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents btnAddStep As Global.System.Web.UI.WebControls.ImageButton

    '''<summary>
    '''Controle rptSteps.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificações, mova a declaração das variáveis do arquivo de design ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents rptSteps As Global.System.Web.UI.WebControls.Repeater

    '''<summary>
    '''Controle lblNoSteps.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificações, mova a declaração das variáveis do arquivo de design ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblNoSteps As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle lblFilterMarker.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificações, mova a declaração das variáveis do arquivo de design ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblFilterMarker As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle ddlFilterMarker.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificações, mova a declaração das variáveis do arquivo de design ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents ddlFilterMarker As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''Controle ddlMarkerValue.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificações, mova a declaração das variáveis do arquivo de design ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents ddlMarkerValue As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''Controle lblFilterValue.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificações, mova a declaração das variáveis do arquivo de design ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblFilterValue As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle ddlValues.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificações, mova a declaração das variáveis do arquivo de design ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents ddlValues As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''Controle ddlCompare.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificações, mova a declaração das variáveis do arquivo de design ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents ddlCompare As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''Controle txtCompareValue.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificações, mova a declaração das variáveis do arquivo de design ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents txtCompareValue As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Controle Item.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificações, mova a declaração das variáveis do arquivo de design ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents Item As Global.Telerik.Web.UI.RadPageView

    '''<summary>
    '''Controle lblTemplates.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificações, mova a declaração das variáveis do arquivo de design ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblTemplates As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle ddlTemplates.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificações, mova a declaração das variáveis do arquivo de design ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents ddlTemplates As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''Controle btnok.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificações, mova a declaração das variáveis do arquivo de design ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents btnok As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''Controle btncancel.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificações, mova a declaração das variáveis do arquivo de design ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents btncancel As Global.System.Web.UI.HtmlControls.HtmlInputButton
End Class
