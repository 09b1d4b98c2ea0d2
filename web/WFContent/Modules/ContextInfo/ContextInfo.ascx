<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.ValdaRex.BaseModules.UI.ContextInfo" %>
<asp:PlaceHolder ID="phcontent" runat="server" />
