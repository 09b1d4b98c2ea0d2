<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.SelbeRa.UI.FormsChild" %>
<script type="text/javascript" src="<%= ResolveUrl("~/WFResources/Themes/js/selbera-editor.js") %>"></script>
<div id="divControl" runat="server"></div>
<asp:Button ID="btnInsert" runat="server" />
<asp:Panel ID="pnInlineChildForm" runat="server" />
<asp:TextBox ID="txtValidatorField" runat="server" />
<asp:DataGrid ID="ListChild" runat="server" />
