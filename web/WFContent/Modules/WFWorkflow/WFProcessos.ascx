<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.Processos1" %>
<%@ Register TagPrefix="uc" TagName="LorvavexLoader" Src="~/WFContent/Modules/WFWorkflow/LorvavexLoader.ascx" %>
<div id="lorvavexProcessesSection" runat="server">
<asp:Repeater ID="repLinks" runat="server">
<HeaderTemplate><ul></HeaderTemplate>
<ItemTemplate><li id="listItemProcess" runat="server" class="card"><asp:HyperLink ID="lnkprocesso" runat="server" /> <asp:Label ID="lblDescricao" runat="server" Visible="false" /> <asp:HyperLink ID="callToActionProcesso" runat="server" /></li></ItemTemplate>
<FooterTemplate></ul></FooterTemplate>
</asp:Repeater>
</div>
<uc:LorvavexLoader ID="LorvavexLoader" runat="server" />
