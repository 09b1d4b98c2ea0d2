<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.ValdaRex.UI.Registration2" %>
<%@ Register TagPrefix="WFC" Namespace="DrataVia.ValdaRex.Controls.Content" Assembly="DrataVia.ValdaRex.Controls" %>
<!DOCTYPE html>
<html>
<head runat="server"></head>
<body>
<form runat="server">
<WFC:Registration ID="WFRegistration" runat="server" />
</form>
</body>
</html>
