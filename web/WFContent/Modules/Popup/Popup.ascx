<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.ValdaRex.BaseModules.UI.Popup" %>
<asp:PlaceHolder ID="phpopup" runat="server" />
