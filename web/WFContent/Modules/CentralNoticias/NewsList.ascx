<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.ValdaRex.BaseModules.UI.NewsList" %>
<asp:UpdatePanel ID="UpdatePanel" runat="server"><ContentTemplate>
<asp:DataList ID="dlNews" runat="server"><ItemTemplate>
<table>
<tr id="dateheader" runat="server"><td><asp:Label ID="lbldate" runat="server" /></td></tr>
<tr id="imagecontainer" runat="server"><td><asp:HyperLink ID="lnkimage" runat="server" /></td></tr>
<tr><td>
<asp:Label ID="lbldata" runat="server" />
<asp:Label ID="lblHora" runat="server" />
<asp:Label ID="lblFonte" runat="server" />
<asp:Label ID="lblAuthor" runat="server" />
<asp:HyperLink ID="lnktitulo" runat="server" />
<asp:Label ID="lblSubTitulo" runat="server" />
<asp:HyperLink ID="lnkolho" runat="server" />
</td></tr>
</table>
</ItemTemplate></asp:DataList>
<table id="pager" runat="server"><tr><td>
<asp:LinkButton ID="btnprevious" runat="server" />
<asp:Label ID="lblindex" runat="server" />
<asp:LinkButton ID="btnnext" runat="server" />
</td></tr></table>
<asp:Label ID="lblnoitems" runat="server" />
<asp:HyperLink ID="lnkseemore" runat="server" />
</ContentTemplate></asp:UpdatePanel>
