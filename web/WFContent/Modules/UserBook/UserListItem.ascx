<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.ValdaRex.BaseModules.UI.UserListItem" %>
<%@ Register TagPrefix="vrc" Namespace="DrataVia.ValdaRex.Controls" Assembly="DrataVia.ValdaRex.Controls" %>
<div id="row" runat="server">
<vrc:UserAvatar ID="avatar" runat="server" />
<asp:PlaceHolder ID="phFields" runat="server" />
</div>
