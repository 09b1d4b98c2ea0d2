<%@ Page Language="C#" AutoEventWireup="false" %>
<%@ Register TagPrefix="WFC" Namespace="DrataVia.ValdaRex.Controls.Content" Assembly="DrataVia.ValdaRex.Controls" %>
<!DOCTYPE html>
<html>
<head runat="server"><title>Logoff</title></head>
<body>
<form runat="server">
<WFC:Manager ID="WFManager" runat="server" NoPageBanner="true" />
<asp:Button ID="btlogoff" runat="server" Text="Sign out" />
</form>
</body>
</html>
