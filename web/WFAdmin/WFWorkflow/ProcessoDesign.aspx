<%@ Page Language="C#" AutoEventWireup="false" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<%@ Register TagPrefix="uc" TagName="ProcessDesigner" Src="~/WFContent/Modules/WFWorkflow/ProcessDesigner.ascx" %>
<!DOCTYPE html>
<html>
<head runat="server"><title>Lorvavex</title></head>
<body>
<form id="form1" runat="server">
<telerik:RadWindowManager ID="ConfigWindows" runat="server" Width="800" Height="600" />
<uc:ProcessDesigner ID="designer" runat="server" />
</form>
</body>
</html>
