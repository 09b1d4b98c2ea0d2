<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.Decisao" %>
<html>
<head runat="server"></head>
<script type="text/javascript" src="../../../WFResources/Themes/js/wf-admin.js"></script>
<form id="form1" runat="server">
<asp:Label ID="lblModuleName" runat="server" />
<asp:Label ID="lbldecisao" runat="server" />
<asp:TextBox ID="txtdecisao" runat="server" />
<asp:RequiredFieldValidator ID="obrdecisao" runat="server" ControlToValidate="txtdecisao" />
<asp:Label ID="lblstatus" runat="server" />
<asp:TextBox ID="txtstatus" runat="server" />
<asp:Label ID="lblqtdassina" runat="server" />
<asp:TextBox ID="txtqtdassina" runat="server" />
<asp:RegularExpressionValidator ID="vlqtdassina" runat="server" Visible="false" />
<asp:Label ID="lblordem" runat="server" />
<asp:TextBox ID="txtordem" runat="server" />
<asp:RegularExpressionValidator ID="vlordem" runat="server" Visible="false" />
<asp:CheckBox ID="chkassinatura" runat="server" />
<asp:Button ID="btnok" runat="server" />
<input type="button" id="btncancel" runat="server" />
</form>
</html>
