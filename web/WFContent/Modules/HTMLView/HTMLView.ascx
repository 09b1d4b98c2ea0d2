<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.ValdaRex.BaseModules.UI.HTMLView" %>
<asp:PlaceHolder ID="phContent" runat="server" />
