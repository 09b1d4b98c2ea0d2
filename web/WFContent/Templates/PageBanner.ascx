<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.ValdaRex.UI.PageBanner" %>
<%@ Register TagPrefix="WFC" Namespace="DrataVia.ValdaRex.Controls.Content" Assembly="DrataVia.ValdaRex.Controls" %>
<input id="btnlogin" runat="server" type="button" value="Login" namekey="login" />
<asp:Button ID="btlogoff" runat="server" Text="Logoff" namekey="logoff" />
<input id="btnedit" runat="server" type="button" value="Edit" namekey="edit" />
<asp:HyperLink ID="lnkapprove" runat="server" Text="Approve" namekey="approve" Visible="false" />
<input id="btnadmin" runat="server" type="button" value="Admin" />
<WFC:PageToolBar ID="WFPageToolBar" runat="server" />
