<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.SelbeRa.UI.DataFrame1" %>
<asp:Repeater ID="rptSources" runat="server">
<ItemTemplate><div class='<%# Eval("ICONSTYLE") %>'><asp:CheckBox ID="chkname" runat="server" /> <asp:HyperLink ID="lnkedit" runat="server" /> <asp:LinkButton ID="lnkremove" runat="server" /></div></ItemTemplate>
</asp:Repeater>
