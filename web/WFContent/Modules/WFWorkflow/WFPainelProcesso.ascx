<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.WFPainelProcesso" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<asp:Panel ID="pnlEtapas" runat="server" />
<asp:Label ID="lblTitle" runat="server" />
<asp:Repeater ID="rptItemsProcess" runat="server" />
<asp:Panel ID="pnlPagerEtapas" runat="server" />
<wf:WebPaging ID="etapasPager" runat="server" />
<asp:Label ID="etapasTotalPages" runat="server" />
<asp:Panel ID="pnCharts" runat="server" />
<asp:HiddenField ID="updValue" runat="server" />
<asp:LinkButton ID="updateButton" runat="server" />
<asp:Label ID="lblSla" runat="server" />
<telerik:RadHtmlChart ID="chtSLAProcessos" runat="server" />
<telerik:RadHtmlChart ID="chtSLAEtapas" runat="server" />
<asp:Panel ID="pnProdutividade" runat="server" />
<asp:Label ID="lblProductivity" runat="server" />
<asp:Repeater ID="rptProdutividade" runat="server" />
<asp:Panel ID="pnlPagerProdutividade" runat="server" />
<wf:WebPaging ID="RightWebPager" runat="server" />
<asp:Label ID="lblRightTotalPages" runat="server" />
