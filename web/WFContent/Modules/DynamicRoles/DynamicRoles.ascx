<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.ValdaRex.BaseModules.UI.DynamicRoles" %>
<asp:Label ID="lblselrole" runat="server" />
<asp:DropDownList ID="lstroles" runat="server" AutoPostBack="true" />
