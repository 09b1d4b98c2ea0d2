<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.ValdaRex.BaseModules.UI.Headlines" %>
<asp:DataList ID="dlNews" runat="server"><ItemTemplate>
<asp:HyperLink ID="lnkimage" runat="server" />
<asp:Label ID="lbldata" runat="server" />
<asp:Label ID="lblHora" runat="server" />
<asp:Label ID="lblFonte" runat="server" />
<asp:Label ID="lblAuthor" runat="server" />
<asp:HyperLink ID="lnktitulo" runat="server" />
<asp:Label ID="lblSubTitulo" runat="server" />
<asp:HyperLink ID="lnkolho" runat="server" />
</ItemTemplate></asp:DataList>
