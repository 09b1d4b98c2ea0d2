<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.PrioridadeEdit" %>
<html>
<head runat="server"></head>
<script type="text/javascript" src="../../WFResources/Themes/js/wf-admin.js"></script>
<form id="form1" runat="server">
<asp:Label ID="lblNome" runat="server" />
<asp:TextBox ID="txtNome" runat="server" />
<asp:RequiredFieldValidator ID="obrnome" runat="server" ControlToValidate="txtNome" />
<asp:Label ID="lblValor" runat="server" />
<asp:TextBox ID="txtValor" runat="server" />
<asp:RequiredFieldValidator ID="reqValor" runat="server" ControlToValidate="txtValor" />
<asp:RegularExpressionValidator ID="vlValor" runat="server" Visible="false" />
<asp:Button ID="btnok" runat="server" />
<input type="button" id="btncancel" runat="server" onclick="CancelEdit();" />
</form>
</html>
