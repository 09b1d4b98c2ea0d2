<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.WFPainel" %>
<%@ Register TagPrefix="uc" TagName="ControlItem" Src="~/WFContent/Modules/WFWorkflow/ControlItem.ascx" %>
<%@ Register TagPrefix="uc" TagName="LorvavexLoader" Src="~/WFContent/Modules/WFWorkflow/LorvavexLoader.ascx" %>
<%@ Register TagPrefix="uc" TagName="WFPainelCharts" Src="~/WFContent/Modules/WFWorkflow/WFPainelCharts.ascx" %>
<%@ Register TagPrefix="uc" TagName="WFPainelTiles" Src="~/WFContent/Modules/WFWorkflow/WFPainelTiles.ascx" %>
<asp:Panel ID="pnlAdvanced" runat="server" Visible="false" CssClass="panel-advanced"><asp:LinkButton ID="lnkAdvanced" runat="server" /></asp:Panel>
<uc:ControlItem ID="ItemControl" runat="server" Visible="false" />
<asp:UpdatePanel ID="updControlPanel" runat="server"><ContentTemplate>
<uc:WFPainelTiles ID="WFPainelTiles" runat="server" Visible="false" />
<uc:WFPainelCharts ID="WFPainelCharts" runat="server" Visible="false" />
<asp:Timer ID="UpdateInterval" runat="server" Enabled="false" />
</ContentTemplate></asp:UpdatePanel>
<uc:LorvavexLoader ID="LorvavexLoader" runat="server" />
