<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.SelbeRa.UI.HTMLControl" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<div id="divControl" runat="server"></div>
<asp:Label ID="lblTextBefore" runat="server" />
<div id="noscrollview" runat="server"></div>
<asp:Label ID="lblview" runat="server" />
<telerik:RadEditor ID="HTMLContent" runat="server" />
<asp:Label ID="lblTextAfter" runat="server" />
