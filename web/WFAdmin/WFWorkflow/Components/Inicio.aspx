<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.Inicio" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<html>
<head runat="server"></head>
<form id="form1" runat="server">
<asp:Label ID="lblModuleName" runat="server" />
<telerik:RadTabStrip ID="tbConfig" runat="server" />
<asp:Label ID="lblrole" runat="server" />
<wf:AccessList ID="listaacesso" runat="server" />
<asp:CheckBox ID="chkautoexec" runat="server" />
<asp:CheckBox ID="chkhidden" runat="server" />
<asp:Repeater ID="rptSLA" runat="server" />
<asp:Button ID="btnok" runat="server" />
<input type="button" id="btncancel" runat="server" />
<telerik:RadMultiPage ID="configPages" runat="server"><telerik:RadPageView ID="Configuracoes" runat="server" /><telerik:RadPageView ID="configsla" runat="server" /></telerik:RadMultiPage>
</form>
</html>
