<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.ProcessoExport" %>
<html>
<head runat="server"><script type="text/javascript" src="/WFResources/Themes/js/wf-admin.js"></script></head>
<form id="form1" runat="server">
<asp:Label ID="lblmessage" runat="server" />
</form>
</html>
