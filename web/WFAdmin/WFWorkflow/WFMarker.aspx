<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.WFMarker1" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<%@ Register TagPrefix="vrcc" Namespace="DrataVia.ValdaRex.Controls.Content" Assembly="DrataVia.ValdaRex.Controls" %>
<html>
<head id="Head1" runat="server"></head>
<form id="form1" runat="server">
<asp:ScriptManager ID="ScriptManager1" runat="server" />
<vrcc:EditorManager ID="EditorManager1" runat="server" />
<telerik:RadTabStrip ID="configTab" runat="server" />
<asp:Label ID="lblProcesso" runat="server" />
<asp:DropDownList ID="ddlProcesso" runat="server" />
<asp:LinkButton ID="btnAdd" runat="server" />
<asp:Label ID="lblProcessos" runat="server" />
<asp:Repeater ID="rptProcessos" runat="server" />
<asp:Label ID="lblExport" runat="server" />
<asp:FileUpload ID="importFile" runat="server" />
<asp:Button ID="btnImport" runat="server" />
<asp:UpdatePanel ID="pnlExecute" runat="server" />
<asp:Button ID="btnExport" runat="server" />
<asp:Button ID="btnForceUpdate" runat="server" />
<asp:Label ID="lblCampo" runat="server" />
<telerik:RadComboBox ID="lstCampos" runat="server" />
<asp:LinkButton ID="btnAddCampo" runat="server" />
<asp:Label ID="lblCampos" runat="server" />
<telerik:RadGrid ID="grdCampos" runat="server" />
<asp:UpdatePanel ID="pnlFilters" runat="server" />
<asp:Label ID="lblFilter" runat="server" />
<asp:DropDownList ID="ddlFilters" runat="server" />
<asp:DropDownList ID="ddlOperacao" runat="server" />
<asp:TextBox ID="txtOperador1" runat="server" />
<asp:Label ID="lblConect" runat="server" />
<asp:TextBox ID="txtOperador2" runat="server" />
<telerik:RadAutoCompleteBox ID="itemsList" runat="server" />
<asp:LinkButton ID="lnkAddFilter" runat="server" />
<asp:Label ID="lblFilters" runat="server" />
<asp:Repeater ID="rptFilters" runat="server" />
<asp:UpdatePanel ID="pnlAgrupamento" runat="server" />
<asp:Label ID="lblGroupShow" runat="server" />
<asp:DropDownList ID="ddlGroupShow" runat="server" />
<asp:Label ID="lblAgrupamento" runat="server" />
<asp:DropDownList ID="ddlAgrupamento" runat="server" />
<asp:Label ID="lblTipoAgrupamento" runat="server" />
<asp:DropDownList ID="ddlTipoAgrupamento" runat="server" />
<asp:Panel ID="pnlValAgrupa" runat="server" />
<asp:Label ID="lblValoresAgrupamento" runat="server" />
<asp:DropDownList ID="ddlValoresAgrupamento" runat="server" />
<asp:CheckBox ID="chkMostrarTabela" runat="server" />
<asp:CheckBox ID="chkAddTotal" runat="server" />
<asp:CheckBox ID="chkAddPct" runat="server" />
<asp:CheckBox ID="chkBindOnLoad" runat="server" />
<asp:Label ID="lblGrafico" runat="server" />
<asp:DropDownList ID="ddlTipoGrafico" runat="server" />
<asp:Panel ID="pnlGraph" runat="server" />
<asp:CheckBox ID="chktitle" runat="server" />
<asp:Label ID="lblGraphWidth" runat="server" />
<asp:TextBox ID="txtGraphWidth" runat="server" />
<asp:RegularExpressionValidator ID="vlWidth" runat="server" Visible="false" />
<asp:Label ID="lblGraphHeight" runat="server" />
<asp:TextBox ID="txtGraphHeight" runat="server" />
<asp:RegularExpressionValidator ID="vlHeight" runat="server" Visible="false" />
<asp:Label ID="lblListagem" runat="server" />
<asp:DropDownList ID="ddlTipoListagem" runat="server" />
<asp:CheckBox ID="chkBindListOnLoad" runat="server" />
<asp:CheckBox ID="chkAllowExport" runat="server" />
<asp:CheckBox ID="chkAllowSort" runat="server" />
<asp:CheckBox ID="chkIncludeFinished" runat="server" />
<asp:CheckBox ID="chkExibirHistoricoItem" runat="server" />
<asp:Label ID="lblSortField" runat="server" />
<asp:DropDownList ID="ddlSort" runat="server" />
<asp:CheckBox ID="chkDescending" runat="server" />
<asp:Label ID="lblPageSize" runat="server" />
<asp:TextBox ID="txtPageSize" runat="server" />
<asp:RegularExpressionValidator ID="vlPageSize" runat="server" Visible="false" />
<asp:Label ID="lblPopupType" runat="server" />
<asp:DropDownList ID="ddlPopUps" runat="server" />
<asp:Button ID="btnPasteLink" runat="server" />
<asp:CheckBox ID="chkUseFieldTitles" runat="server" />
<asp:Label ID="lblCreatedLink" runat="server" />
<asp:Button ID="btnPrevious" runat="server" />
<asp:Button ID="btnOK" runat="server" />
<input type="button" id="btncancel" runat="server" />
<asp:Button ID="btnNext" runat="server" />
<telerik:RadMultiPage ID="configPages" runat="server"><telerik:RadPageView ID="configPage" runat="server" /><telerik:RadPageView ID="fieldsPage" runat="server" /><telerik:RadPageView ID="filterPage" runat="server" /><telerik:RadPageView ID="groupPage" runat="server" /><telerik:RadPageView ID="listPage" runat="server" /><telerik:RadPageView ID="dataPage" runat="server" /></telerik:RadMultiPage>
</form>
</html>
