<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.WFMarkerHandler" %>
<html>
<head runat="server"></head>
<form id="form1" runat="server">
</form>
</html>
