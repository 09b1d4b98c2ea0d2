<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.TestPage" %>
<html>
<head runat="server"></head>
<form id="form1" runat="server">
<asp:Button ID="test" runat="server" />
</form>
</html>
