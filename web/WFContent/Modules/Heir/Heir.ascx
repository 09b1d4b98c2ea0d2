<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.ValdaRex.BaseModules.UI.Heir1" %>
<asp:PlaceHolder ID="inheritedcontent" runat="server" />
