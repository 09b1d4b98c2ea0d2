<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.ValdaRex.UI._Default" %>
<!DOCTYPE html>
<html>
<head runat="server"></head>
<body>
<form id="form1" runat="server">
</form>
</body>
</html>
