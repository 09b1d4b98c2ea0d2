<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.ValdaRex.BaseModules.UI.Redirect" %>
<asp:Label ID="lblURL" runat="server" />
