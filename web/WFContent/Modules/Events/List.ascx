<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.ValdaRex.BaseModules.UI._Event" %>
<asp:Repeater ID="repevent" runat="server"><ItemTemplate>
<asp:Label ID="lbldateopen" runat="server" />
<asp:HyperLink ID="editlink" runat="server" />
<asp:ImageButton ID="btndel" runat="server" />
<asp:Image ID="imgevent" runat="server" />
<asp:Label ID="lbltitle" runat="server" />
<asp:Label ID="lbldate" runat="server" />
<asp:Label ID="lbltext" runat="server" />
<asp:Label ID="lbllocal" runat="server" />
<asp:Image ID="imgcalendar" runat="server" />
<asp:HyperLink ID="lnkoutlook" runat="server" />
<asp:Label ID="lbldateclose" runat="server" />
</ItemTemplate><FooterTemplate><table><tr id="pager" runat="server" visible="false"><td><asp:Label ID="lblpagina" runat="server" /><asp:Repeater ID="rptpager" runat="server"><ItemTemplate><asp:LinkButton ID="lnkpage" runat="server" /></ItemTemplate></asp:Repeater></td></tr></table></FooterTemplate></asp:Repeater>
<asp:HyperLink ID="lnkseemore" runat="server" />
