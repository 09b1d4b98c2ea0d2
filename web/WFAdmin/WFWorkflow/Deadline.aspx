<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.Deadline" %>
<html>
<head runat="server"></head>
<form id="form1" runat="server">
<asp:TextBox ID="txtProcesso" runat="server" />
<asp:TextBox ID="txtDataInicio" runat="server" />
<asp:Button ID="btnListar" runat="server" />
<asp:Button ID="btnLimpar" runat="server" />
<asp:Button ID="btnAtualizar" runat="server" />
<asp:GridView ID="gridItens" runat="server" />
</form>
</html>
