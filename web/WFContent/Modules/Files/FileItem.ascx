<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.ValdaRex.BaseModules.UI.FileItem" %>
<asp:HyperLink ID="lnkFile" runat="server" />
