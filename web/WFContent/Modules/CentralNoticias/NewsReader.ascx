<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.ValdaRex.BaseModules.UI.NewsReader1" %>
<asp:HyperLink ID="lnkback" runat="server" />
<asp:Label ID="lbltitulo" runat="server" />
<asp:Label ID="lblsubtitulo" runat="server" />
<asp:Label ID="lblData" runat="server" />
<asp:Label ID="lblHora" runat="server" />
<asp:Label ID="lblFonte" runat="server" />
<asp:Label ID="lblAuthor" runat="server" />
<img id="newsimg" runat="server" />
<asp:PlaceHolder ID="phnoticia" runat="server" />
<asp:Label ID="lbltags" runat="server" />
<asp:Repeater ID="rpttags" runat="server"><ItemTemplate><asp:HyperLink ID="lnktags" runat="server" /></ItemTemplate></asp:Repeater>
