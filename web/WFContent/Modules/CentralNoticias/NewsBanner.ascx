<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.ValdaRex.BaseModules.UI.NewsBanner" %>
<asp:Repeater ID="banners" runat="server"><ItemTemplate>
<asp:HyperLink ID="lnkbanner" runat="server" />
</ItemTemplate></asp:Repeater>
