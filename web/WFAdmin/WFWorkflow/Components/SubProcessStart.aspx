<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.SubProcessStart1" %>
<html>
<head runat="server"></head>
<script type="text/javascript" src="../../../WFResources/Themes/js/wf-admin.js"></script>
<form id="form1" runat="server">
<asp:Label ID="lblModuleName" runat="server" />
<asp:Literal ID="lblnome1" runat="server" />
<asp:TextBox ID="txtnome" runat="server" />
<asp:RequiredFieldValidator ID="obrnome" runat="server" ControlToValidate="txtnome" />
<asp:Literal ID="lblFields1" runat="server" />
<asp:TextBox ID="txtfield" runat="server" />
<asp:LinkButton ID="imgAddField" runat="server" />
<asp:RegularExpressionValidator ID="vlField" runat="server" Visible="false" />
<asp:ListBox ID="lstFields" runat="server" />
<asp:LinkButton ID="imgDelField" runat="server" />
<asp:Button ID="btnok" runat="server" />
<input type="button" id="btncancel" runat="server" />
</form>
</html>
