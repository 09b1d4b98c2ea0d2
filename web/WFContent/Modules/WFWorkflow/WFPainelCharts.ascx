<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.WFPainelCharts" %>
<%@ Register TagPrefix="uc" TagName="WFPainelItems" Src="~/WFContent/Modules/WFWorkflow/PainelItems.ascx" %>
<%@ Register TagPrefix="uc" TagName="WFPainelProcesso" Src="~/WFContent/Modules/WFWorkflow/WFPainelProcesso.ascx" %>
<%@ Register TagPrefix="uc" TagName="WFPainelSumario" Src="~/WFContent/Modules/WFWorkflow/WFPainelSumario.ascx" %>
<asp:Panel ID="pnlFilter" runat="server" />
<asp:Label ID="lblProcessName" runat="server" />
<asp:DropDownList ID="ddlProcess" runat="server" />
<asp:Label ID="lblSearch" runat="server" />
<asp:TextBox ID="txtSearchText" runat="server" />
<asp:Button ID="btnsearch" runat="server" />
<asp:Button ID="btnShowSummary" runat="server" />
<uc:WFPainelSumario ID="painelSumario" runat="server" />
<uc:WFPainelProcesso ID="painelProcesso" runat="server" />
<uc:WFPainelItems ID="WFPainelItems" runat="server" />
