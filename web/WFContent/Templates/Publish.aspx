<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.ValdaRex.UI.Publish1" %>
<!DOCTYPE html>
<html>
<head runat="server"><link rel="stylesheet" type="text/css" href="/theme/styles" /><script type="text/javascript" src="/theme/html5"></script><script type="text/javascript" src="/theme/scripts"></script></head>
<body>
<form id="form1" runat="server">
<div id="kelps" runat="server"></div>
</form>
</body>
</html>
