<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.WFMarker1" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<%@ Register TagPrefix="vrcc" Namespace="DrataVia.ValdaRex.Controls.Content" Assembly="DrataVia.ValdaRex.Controls" %>
<html>
<head id="Head1" runat="server"></head>
<script type="text/javascript" src="../../WFResources/Themes/js/wf-admin.js"></script>
<form id="form1" runat="server">
<asp:ScriptManager ID="ScriptManager1" runat="server" />
<vrcc:EditorManager ID="EditorManager1" runat="server" />
<telerik:RadTabStrip ID="configTab" runat="server" MultiPageID="configPages"><Tabs><telerik:RadTab /><telerik:RadTab /><telerik:RadTab /><telerik:RadTab /><telerik:RadTab /></Tabs></telerik:RadTabStrip>
<telerik:RadMultiPage ID="configPages" runat="server">
<telerik:RadPageView ID="configPage" runat="server">
<asp:Label ID="lblProcesso" runat="server" />
<asp:DropDownList ID="ddlProcesso" runat="server" />
<asp:LinkButton ID="btnAdd" runat="server" />
<asp:Label ID="lblProcessos" runat="server" />
<asp:Repeater ID="rptProcessos" runat="server">
<ItemTemplate><div><asp:HiddenField ID="hidProcId" runat="server" /><asp:Label ID="lblProcName" runat="server" /> <asp:ImageButton ID="removeProc" runat="server" AlternateText="&#10005;" /></div></ItemTemplate>
</asp:Repeater>
<asp:Label ID="lblExport" runat="server" />
<asp:FileUpload ID="importFile" runat="server" />
<asp:Button ID="btnImport" runat="server" />
<asp:UpdatePanel ID="pnlExecute" runat="server"><ContentTemplate>
<asp:Button ID="btnExport" runat="server" />
<asp:Button ID="btnForceUpdate" runat="server" />
</ContentTemplate></asp:UpdatePanel>
</telerik:RadPageView>
<telerik:RadPageView ID="fieldsPage" runat="server">
<asp:Label ID="lblCampo" runat="server" />
<telerik:RadComboBox ID="lstCampos" runat="server" />
<asp:LinkButton ID="btnAddCampo" runat="server" />
<asp:Label ID="lblCampos" runat="server" />
<telerik:RadGrid ID="grdCampos" runat="server" AutoGenerateColumns="false">
<MasterTableView>
<Columns>
<telerik:GridTemplateColumn UniqueName="NOMECAMPO"><ItemTemplate><asp:HiddenField ID="identificador" runat="server" /><asp:Image ID="imgCampo" runat="server" /><asp:Label ID="lblCampo" runat="server" /></ItemTemplate></telerik:GridTemplateColumn>
<telerik:GridTemplateColumn UniqueName="MOSTRAR"><ItemTemplate><asp:CheckBox ID="chkMostrar" runat="server" /></ItemTemplate></telerik:GridTemplateColumn>
<telerik:GridTemplateColumn UniqueName="UNICO"><ItemTemplate><asp:CheckBox ID="chkUnico" runat="server" /></ItemTemplate></telerik:GridTemplateColumn>
<telerik:GridTemplateColumn UniqueName="TITULOCAMPO"><ItemTemplate><asp:TextBox ID="txtTitulo" runat="server" /></ItemTemplate></telerik:GridTemplateColumn>
<telerik:GridTemplateColumn UniqueName="TOOLTIP"><ItemTemplate><asp:TextBox ID="txtTooltip" runat="server" /></ItemTemplate></telerik:GridTemplateColumn>
<telerik:GridTemplateColumn UniqueName="BUSCA"><ItemTemplate><asp:DropDownList ID="ddlBusca" runat="server" /></ItemTemplate></telerik:GridTemplateColumn>
<telerik:GridTemplateColumn UniqueName="FORMATO"><ItemTemplate><asp:DropDownList ID="ddlFormato" runat="server" /></ItemTemplate></telerik:GridTemplateColumn>
<telerik:GridTemplateColumn UniqueName="PRINCIPAL"><ItemTemplate><asp:RadioButton ID="btnMain" runat="server" GroupName="mainMarker" /></ItemTemplate></telerik:GridTemplateColumn>
<telerik:GridTemplateColumn UniqueName="REMOVER"><ItemTemplate><asp:ImageButton ID="removeCampo" runat="server" AlternateText="&#10005;" /></ItemTemplate></telerik:GridTemplateColumn>
</Columns>
</MasterTableView>
</telerik:RadGrid>
</telerik:RadPageView>
<telerik:RadPageView ID="filterPage" runat="server">
<asp:UpdatePanel ID="pnlFilters" runat="server"><ContentTemplate>
<asp:Label ID="lblFilter" runat="server" />
<asp:DropDownList ID="ddlFilters" runat="server" AutoPostBack="true" />
<asp:DropDownList ID="ddlOperacao" runat="server" AutoPostBack="true" />
<asp:TextBox ID="txtOperador1" runat="server" />
<asp:Label ID="lblConect" runat="server" />
<asp:TextBox ID="txtOperador2" runat="server" />
<telerik:RadAutoCompleteBox ID="itemsList" runat="server" />
<asp:LinkButton ID="lnkAddFilter" runat="server" />
<asp:Label ID="lblFilters" runat="server" />
<asp:Repeater ID="rptFilters" runat="server">
<ItemTemplate><div><asp:HiddenField ID="Identificador" runat="server" /><asp:Label ID="lblFieldName" runat="server" /> <asp:Label ID="lblOperador" runat="server" /> <asp:Label ID="lblDescricao" runat="server" /> <asp:ImageButton ID="removeFiltro" runat="server" AlternateText="&#10005;" /></div></ItemTemplate>
</asp:Repeater>
</ContentTemplate></asp:UpdatePanel>
</telerik:RadPageView>
<telerik:RadPageView ID="groupPage" runat="server">
<asp:UpdatePanel ID="pnlAgrupamento" runat="server"><ContentTemplate>
<asp:Label ID="lblGroupShow" runat="server" />
<asp:DropDownList ID="ddlGroupShow" runat="server" AutoPostBack="true" />
<asp:Label ID="lblAgrupamento" runat="server" />
<asp:DropDownList ID="ddlAgrupamento" runat="server" />
<asp:Label ID="lblTipoAgrupamento" runat="server" />
<asp:DropDownList ID="ddlTipoAgrupamento" runat="server" AutoPostBack="true" />
<asp:Panel ID="pnlValAgrupa" runat="server">
<asp:Label ID="lblValoresAgrupamento" runat="server" />
<asp:DropDownList ID="ddlValoresAgrupamento" runat="server" />
</asp:Panel>
<asp:CheckBox ID="chkMostrarTabela" runat="server" />
<asp:CheckBox ID="chkAddTotal" runat="server" />
<asp:CheckBox ID="chkAddPct" runat="server" />
<asp:CheckBox ID="chkBindOnLoad" runat="server" />
<asp:Label ID="lblGrafico" runat="server" />
<asp:DropDownList ID="ddlTipoGrafico" runat="server" AutoPostBack="true" />
<asp:Panel ID="pnlGraph" runat="server">
<asp:CheckBox ID="chktitle" runat="server" />
<asp:Label ID="lblGraphWidth" runat="server" />
<asp:TextBox ID="txtGraphWidth" runat="server" />
<asp:RegularExpressionValidator ID="vlWidth" runat="server" Visible="false" />
<asp:Label ID="lblGraphHeight" runat="server" />
<asp:TextBox ID="txtGraphHeight" runat="server" />
<asp:RegularExpressionValidator ID="vlHeight" runat="server" Visible="false" />
</asp:Panel>
</ContentTemplate></asp:UpdatePanel>
</telerik:RadPageView>
<telerik:RadPageView ID="listPage" runat="server">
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
<asp:Button ID="btnPasteLink" runat="server" OnClick="btnCreateLink_Click" />
<asp:CheckBox ID="chkUseFieldTitles" runat="server" />
<asp:Label ID="lblCreatedLink" runat="server" />
</telerik:RadPageView>
<telerik:RadPageView ID="dataPage" runat="server" />
</telerik:RadMultiPage>
<asp:Button ID="btnPrevious" runat="server" />
<asp:Button ID="btnOK" runat="server" />
<input type="button" id="btncancel" runat="server" onclick="CancelEdit();" />
<asp:Button ID="btnNext" runat="server" />
</form>
</html>
