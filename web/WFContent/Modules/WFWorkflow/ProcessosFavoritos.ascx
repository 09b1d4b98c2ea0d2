<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.ProcessosFavoritos" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<%@ Register TagPrefix="uc" TagName="LorvavexLoader" Src="~/WFContent/Modules/WFWorkflow/LorvavexLoader.ascx" %>
<asp:HyperLink ID="lnkEditar" runat="server" />
<asp:Label ID="lblTitle" runat="server" />
<asp:Repeater ID="repLinks" runat="server">
<HeaderTemplate><ul></HeaderTemplate>
<ItemTemplate><li><asp:HyperLink ID="lnkprocesso" runat="server" /> <asp:HyperLink ID="callToActionProcesso" runat="server" /></li></ItemTemplate>
<FooterTemplate></ul></FooterTemplate>
</asp:Repeater>
<asp:LinkButton ID="lnkRefresh" runat="server" Text="Refresh" />
<uc:LorvavexLoader ID="LorvavexLoader" runat="server" />
<wf:WindowManager ID="FavWindowManager" runat="server" />
<telerik:RadWindow ID="WFListFav" runat="server" />
