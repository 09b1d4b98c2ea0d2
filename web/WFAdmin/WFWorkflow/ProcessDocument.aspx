<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.ProcessDocument" %>
<!DOCTYPE html>
<html>
<head runat="server"></head>
<body>
<asp:Literal ID="litDocumentation" runat="server" />
</body>
</html>
