<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.WFAreaTrabalho1" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<%@ Register TagPrefix="vrcc" Namespace="DrataVia.ValdaRex.Controls.Content" Assembly="DrataVia.ValdaRex.Controls" %>
<html>
<head id="Head1" runat="server"></head>
<form id="form1" runat="server">
<asp:ScriptManager ID="ScriptManager1" runat="server" />
<vrcc:EditorManager ID="EditorManager1" runat="server" />
<asp:Label ID="lbltitle" runat="server" />
<telerik:RadTabStrip ID="tbConfig" runat="server" />
<asp:UpdatePanel ID="pnlcampos" runat="server" />
<telerik:RadGrid ID="grdCampos" runat="server" />
<asp:Label ID="lblTitListagem" runat="server" />
<asp:CheckBox ID="chkExport" runat="server" />
<table><tr id="tdExportHistory" runat="server"><td></td></tr></table>
<asp:CheckBox ID="chkExportHistory" runat="server" />
<asp:CheckBox ID="chkCustom" runat="server" />
<asp:CheckBox ID="chkExclusao" runat="server" />
<asp:CheckBox ID="chkPriorityInbox" runat="server" />
<asp:CheckBox ID="chkPriorityObs" runat="server" />
<asp:CheckBox ID="chkImportant" runat="server" />
<asp:CheckBox ID="chkVinculo" runat="server" />
<asp:CheckBox ID="chkExec" runat="server" />
<asp:Label ID="lblTamPagina" runat="server" />
<asp:TextBox ID="txtTamPagina" runat="server" />
<asp:RegularExpressionValidator ID="vlTamPagina" runat="server" Visible="false" />
<asp:Label ID="lblIntervalo" runat="server" />
<asp:TextBox ID="txtIntervalo" runat="server" />
<asp:RegularExpressionValidator ID="vlIntervalo" runat="server" Visible="false" />
<asp:Label ID="lblLargura" runat="server" />
<asp:TextBox ID="txtLargura" runat="server" />
<asp:RegularExpressionValidator ID="vlLargura" runat="server" Visible="false" />
<asp:Label ID="lblAltura" runat="server" />
<asp:TextBox ID="txtAltura" runat="server" />
<asp:RegularExpressionValidator ID="vlAltura" runat="server" Visible="false" />
<asp:Label ID="lblTitInbox" runat="server" />
<asp:CheckBox ID="chkLote" runat="server" />
<asp:Label ID="lblTitMeusObs" runat="server" />
<asp:CheckBox ID="chkFinalizados" runat="server" />
<asp:CheckBox ID="chkGroupItems" runat="server" />
<asp:Label ID="lblSort" runat="server" />
<asp:Label ID="lblSortColumn" runat="server" />
<asp:DropDownList ID="ddlSortColumn" runat="server" />
<asp:CheckBox ID="chkDescending" runat="server" />
<asp:Label ID="lblTitPaineis" runat="server" />
<asp:Label ID="lblpaineis" runat="server" />
<asp:CheckBox ID="chkShowInbox" runat="server" />
<asp:CheckBox ID="chkShowMyItems" runat="server" />
<asp:CheckBox ID="chkShowOutlook" runat="server" />
<asp:Label ID="lblCarregamento" runat="server" />
<asp:DropDownList ID="lstCarregamento" runat="server" />
<asp:Label ID="lblTitGroups" runat="server" />
<asp:CheckBox ID="chkGroupParent" runat="server" />
<asp:CheckBox ID="chkGroupProcess" runat="server" />
<asp:CheckBox ID="chkGroupSLAP" runat="server" />
<asp:CheckBox ID="chkGroupSLAS" runat="server" />
<asp:Label ID="lblFieldGroup" runat="server" />
<asp:DropDownList ID="ddlGroupFields" runat="server" />
<asp:Label ID="lblMarkerGroup" runat="server" />
<asp:DropDownList ID="ddlGroupMarkers" runat="server" />
<table><tr id="hidden1" runat="server"><td></td></tr></table>
<table><tr id="hidden2" runat="server"><td></td></tr></table>
<asp:Label ID="lblFormaVisualizacao" runat="server" />
<asp:DropDownList ID="ddlFormaVisualizacao" runat="server" />
<asp:Label ID="lblSearchType" runat="server" />
<asp:CheckBox ID="chkBasicSearch" runat="server" />
<asp:CheckBox ID="chkAdvancedSearch" runat="server" />
<asp:UpdatePanel ID="UpdatePanel1" runat="server" />
<asp:Label ID="lblFilterProcess" runat="server" />
<asp:DropDownList ID="ddlFilterProcess" runat="server" />
<asp:Label ID="lblFilterStep" runat="server" />
<asp:RadioButtonList ID="selStepFilter" runat="server" />
<asp:DropDownList ID="ddlFilterStepProcess" runat="server" />
<asp:DropDownList ID="ddlFilterSteps" runat="server" />
<asp:ImageButton ID="btnAddStep" runat="server" />
<asp:Repeater ID="rptSteps" runat="server" />
<asp:Label ID="lblNoSteps" runat="server" />
<asp:Label ID="lblFilterMarker" runat="server" />
<asp:DropDownList ID="ddlFilterMarker" runat="server" />
<asp:DropDownList ID="ddlMarkerValue" runat="server" />
<asp:Label ID="lblFilterValue" runat="server" />
<asp:DropDownList ID="ddlValues" runat="server" />
<asp:DropDownList ID="ddlCompare" runat="server" />
<asp:TextBox ID="txtCompareValue" runat="server" />
<asp:Label ID="lblTemplates" runat="server" />
<asp:DropDownList ID="ddlTemplates" runat="server" />
<asp:Button ID="btnok" runat="server" />
<input type="button" id="btncancel" runat="server" />
<telerik:RadMultiPage ID="configPages" runat="server"><telerik:RadPageView ID="Campos" runat="server" /><telerik:RadPageView ID="Listagem" runat="server" /><telerik:RadPageView ID="Agrupamentos" runat="server" /><telerik:RadPageView ID="Filtros" runat="server" /><telerik:RadPageView ID="Item" runat="server" /></telerik:RadMultiPage>
</form>
</html>
