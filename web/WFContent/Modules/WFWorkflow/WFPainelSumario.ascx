<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.WFPainelSumario" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<asp:Panel ID="pnProcessos" runat="server" />
<asp:Label ID="lblProcessos" runat="server" />
<asp:Repeater ID="rptProcessos" runat="server" />
<asp:Panel ID="pnlPagerProcessos" runat="server" />
<wf:WebPaging ID="LeftWebPager" runat="server" />
<asp:Label ID="lblLeftTotalPages" runat="server" />
<asp:Panel ID="pnCharts" runat="server" />
<asp:HiddenField ID="updValue" runat="server" />
<asp:LinkButton ID="updateButton" runat="server" />
<asp:Label ID="lblSLA" runat="server" />
<telerik:RadHtmlChart ID="chtProcessos" runat="server" />
<telerik:RadHtmlChart ID="chtEtapas" runat="server" />
<asp:Panel ID="pnProdutividade" runat="server" />
<asp:Label ID="lblProductivity" runat="server" />
<asp:Repeater ID="rptProdutividade" runat="server" />
<asp:Panel ID="pnlPagerProdutividade" runat="server" />
<wf:WebPaging ID="RightWebPager" runat="server" />
<asp:Label ID="lblRightTotalPages" runat="server" />
