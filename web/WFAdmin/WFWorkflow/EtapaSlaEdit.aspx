<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.EtapaSlaEdit" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<html>
<head runat="server"></head>
<script type="text/javascript" src="../../WFResources/Themes/js/wf-admin.js"></script>
<form id="form1" runat="server">
<asp:Label ID="lblNome" runat="server" />
<asp:TextBox ID="txtNome" runat="server" />
<asp:RequiredFieldValidator ID="obrnome" runat="server" ControlToValidate="txtNome" />
<asp:Label ID="lblCor" runat="server" />
<wf:ColorPicker ID="cpkCor" runat="server" />
<asp:CheckBox ID="chkAtraso" runat="server" />
<asp:Label ID="lblOrdem" runat="server" />
<asp:TextBox ID="txtOrdem" runat="server" />
<asp:RequiredFieldValidator ID="reqOrdem" runat="server" ControlToValidate="txtOrdem" />
<asp:RegularExpressionValidator ID="vlOrdem" runat="server" Visible="false" />
<asp:Button ID="btnok" runat="server" />
<input type="button" id="btncancel" runat="server" onclick="CancelEdit();" />
</form>
</html>
