<%@ Page Language="C#" AutoEventWireup="false" EnableEventValidation="false" Inherits="DrataVia.ValdaRex.UI.HeaderFooter1" %>
<%@ Register TagPrefix="WFC" Namespace="DrataVia.ValdaRex.Controls.Content" Assembly="DrataVia.ValdaRex.Controls" %>
<!DOCTYPE html>
<html>
<head runat="server"><link rel="stylesheet" type="text/css" href="/theme/styles" /><script type="text/javascript" src="/theme/html5"></script><script type="text/javascript" src="/theme/scripts"></script></head>
<body>
<form runat="server">
<asp:ScriptManager ID="ScriptManager1" runat="server"><Scripts><asp:ScriptReference Path="/WFResources/Themes/js/wf-admin.js" /></Scripts></asp:ScriptManager>
<WFC:Manager ID="WFManager" runat="server" />
<WFC:PageToolBar ID="WFPageToolBar" runat="server" />
<WFC:Repository ID="headerfooter" runat="server" />
</form>
</body>
</html>
