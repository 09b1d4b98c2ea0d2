<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.WFPainel" %>
<%@ Register TagPrefix="uc" TagName="ControlItem" Src="~/WFContent/Modules/WFWorkflow/ControlItem.ascx" %>
<%@ Register TagPrefix="uc" TagName="LorvavexLoader" Src="~/WFContent/Modules/WFWorkflow/LorvavexLoader.ascx" %>
<%@ Register TagPrefix="uc" TagName="WFPainelCharts" Src="~/WFContent/Modules/WFWorkflow/WFPainelCharts.ascx" %>
<%@ Register TagPrefix="uc" TagName="WFPainelTiles" Src="~/WFContent/Modules/WFWorkflow/WFPainelTiles.ascx" %>
<asp:Panel ID="pnlAdvanced" runat="server" />
<asp:LinkButton ID="lnkAdvanced" runat="server" />
<uc:ControlItem ID="ItemControl" runat="server" />
<asp:UpdatePanel ID="updControlPanel" runat="server" />
<uc:WFPainelTiles ID="WFPainelTiles" runat="server" />
<uc:WFPainelCharts ID="WFPainelCharts" runat="server" />
<asp:Timer ID="UpdateInterval" runat="server" />
<uc:LorvavexLoader ID="LorvavexLoader" runat="server" />
