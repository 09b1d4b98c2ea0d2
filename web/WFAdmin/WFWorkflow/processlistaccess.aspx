<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.ProcessListAccess" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<%@ Register TagPrefix="uc" TagName="TagHeadAdmin" Src="~/WFControls/TagHeadAdmin.ascx" %>
<html>
<head runat="server"></head>
<form id="form1" runat="server">
<uc:TagHeadAdmin ID="TagHeadAdmin" runat="server" />
<wf:AccessList ID="listaacesso" runat="server" />
</form>
</html>
