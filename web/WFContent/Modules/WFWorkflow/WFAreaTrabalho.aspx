<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.WFAreaTrabalho1" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<%@ Register TagPrefix="vrcc" Namespace="DrataVia.ValdaRex.Controls.Content" Assembly="DrataVia.ValdaRex.Controls" %>
<html>
<head id="Head1" runat="server"><script type="text/javascript" src="../../../WFResources/Themes/js/wf-admin.js"></script></head>
<form id="form1" runat="server">
<asp:ScriptManager ID="ScriptManager1" runat="server" />
<vrcc:EditorManager ID="EditorManager1" runat="server" />
<asp:Label ID="lbltitle" runat="server" />
<telerik:RadTabStrip ID="tbConfig" runat="server" MultiPageID="configPages"><Tabs><telerik:RadTab /><telerik:RadTab /><telerik:RadTab /><telerik:RadTab /><telerik:RadTab /></Tabs></telerik:RadTabStrip>
<asp:UpdatePanel ID="pnlcampos" runat="server"><ContentTemplate>
<telerik:RadGrid ID="grdCampos" runat="server" AutoGenerateColumns="false"><MasterTableView><Columns>
<telerik:GridTemplateColumn UniqueName="NomeCampo"><ItemTemplate><asp:HiddenField ID="identificador" runat="server" /><asp:HiddenField ID="agrupamento" runat="server" /><asp:Label ID="lblCampo" runat="server" /></ItemTemplate></telerik:GridTemplateColumn>
<telerik:GridTemplateColumn UniqueName="Mostrar"><ItemTemplate><asp:CheckBox ID="chkMostrar" runat="server" /></ItemTemplate></telerik:GridTemplateColumn>
<telerik:GridTemplateColumn UniqueName="Opcional"><ItemTemplate><asp:CheckBox ID="chkOpcional" runat="server" /></ItemTemplate></telerik:GridTemplateColumn>
<telerik:GridTemplateColumn UniqueName="Filtrar"><ItemTemplate><asp:CheckBox ID="chkFiltrar" runat="server" /></ItemTemplate></telerik:GridTemplateColumn>
<telerik:GridTemplateColumn UniqueName="TituloCampo"><ItemTemplate><asp:TextBox ID="txtTitulo" runat="server" /></ItemTemplate></telerik:GridTemplateColumn>
<telerik:GridTemplateColumn UniqueName="ToolTip"><ItemTemplate><asp:TextBox ID="txtTooltip" runat="server" /></ItemTemplate></telerik:GridTemplateColumn>
</Columns></MasterTableView></telerik:RadGrid>
</ContentTemplate></asp:UpdatePanel>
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
<asp:RegularExpressionValidator ID="vlTamPagina" runat="server" ControlToValidate="txtTamPagina" ValidationExpression="\d*" />
<asp:Label ID="lblIntervalo" runat="server" />
<asp:TextBox ID="txtIntervalo" runat="server" />
<asp:RegularExpressionValidator ID="vlIntervalo" runat="server" ControlToValidate="txtIntervalo" ValidationExpression="\d*" />
<asp:Label ID="lblLargura" runat="server" />
<asp:TextBox ID="txtLargura" runat="server" />
<asp:RegularExpressionValidator ID="vlLargura" runat="server" ControlToValidate="txtLargura" ValidationExpression="\d*" />
<asp:Label ID="lblAltura" runat="server" />
<asp:TextBox ID="txtAltura" runat="server" />
<asp:RegularExpressionValidator ID="vlAltura" runat="server" ControlToValidate="txtAltura" ValidationExpression="\d*" />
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
<asp:UpdatePanel ID="UpdatePanel1" runat="server"><ContentTemplate>
<asp:Label ID="lblFilterProcess" runat="server" />
<asp:DropDownList ID="ddlFilterProcess" runat="server" AutoPostBack="true" />
<asp:Label ID="lblFilterStep" runat="server" />
<asp:RadioButtonList ID="selStepFilter" runat="server" />
<asp:DropDownList ID="ddlFilterStepProcess" runat="server" AutoPostBack="true" />
<asp:DropDownList ID="ddlFilterSteps" runat="server" />
<asp:ImageButton ID="btnAddStep" runat="server" AlternateText="+" />
<asp:Repeater ID="rptSteps" runat="server">
<HeaderTemplate><table><tr><th><asp:Label ID="lblProcTitle" runat="server" /></th><th><asp:Label ID="lblStepTitle" runat="server" /></th><th></th></tr></HeaderTemplate>
<ItemTemplate><tr><td><asp:Label ID="lblProcName" runat="server" /></td><td><asp:Label ID="lblStepName" runat="server" /></td><td><asp:ImageButton ID="btndelStep" runat="server" AlternateText="X" /></td></tr></ItemTemplate>
<FooterTemplate></table></FooterTemplate>
</asp:Repeater>
<asp:Label ID="lblNoSteps" runat="server" />
<asp:Label ID="lblFilterMarker" runat="server" />
<asp:DropDownList ID="ddlFilterMarker" runat="server" AutoPostBack="true" />
<asp:DropDownList ID="ddlMarkerValue" runat="server" />
<asp:Label ID="lblFilterValue" runat="server" />
<asp:DropDownList ID="ddlValues" runat="server" />
<asp:DropDownList ID="ddlCompare" runat="server" />
<asp:TextBox ID="txtCompareValue" runat="server" />
</ContentTemplate></asp:UpdatePanel>
<asp:Label ID="lblTemplates" runat="server" />
<asp:DropDownList ID="ddlTemplates" runat="server" />
<asp:Button ID="btnok" runat="server" />
<input type="button" id="btncancel" runat="server" onclick="CancelEdit();" />
<telerik:RadMultiPage ID="configPages" runat="server"><telerik:RadPageView ID="Campos" runat="server" /><telerik:RadPageView ID="Listagem" runat="server" /><telerik:RadPageView ID="Agrupamentos" runat="server" /><telerik:RadPageView ID="Filtros" runat="server" /><telerik:RadPageView ID="Item" runat="server" /></telerik:RadMultiPage>
</form>
</html>
