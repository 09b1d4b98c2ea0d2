<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.ValdaRex.UI.PageBanner" %>
<%@ Register TagPrefix="WFC" Namespace="DrataVia.ValdaRex.Controls.Content" Assembly="DrataVia.ValdaRex.Controls" %>
<input id="btnlogin" runat="server" type="button" />
<asp:Button ID="btlogoff" runat="server" />
<input id="btnedit" runat="server" type="button" />
<asp:HyperLink ID="lnkapprove" runat="server" />
<input id="btnadmin" runat="server" type="button" />
<WFC:PageToolBar ID="WFPageToolBar" runat="server" />
