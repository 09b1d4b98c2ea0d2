<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.ValdaRex.UI.LoginPage" %>
<%@ Register TagPrefix="WFC" Namespace="DrataVia.ValdaRex.Controls.Content" Assembly="DrataVia.ValdaRex.Controls" %>
<!DOCTYPE html>
<html>
<head runat="server"><title>Login</title></head>
<body>
<form runat="server">
<WFC:Login ID="WFLogin" runat="server" />
</form>
</body>
</html>
