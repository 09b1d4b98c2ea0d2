<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.Observador" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<%@ Register TagPrefix="wfs" Namespace="DrataVia.WFWorkflow.Services.UI" Assembly="DrataVia.WFWorkflow.Services" %>
<html>
<head runat="server"></head>
<script type="text/javascript" src="../../../WFResources/Themes/js/wf-admin.js"></script>
<form id="form1" runat="server">
<asp:ScriptManager runat="server" />
<asp:Label ID="lblModuleName" runat="server" />
<asp:Label ID="lblnome" runat="server" />
<asp:TextBox ID="txtnome" runat="server" />
<asp:RequiredFieldValidator ID="obrnome" runat="server" ControlToValidate="txtnome" />
<asp:UpdatePanel ID="pnlSelMode" runat="server" />
<asp:RadioButton ID="btnUseAccessList" runat="server" />
<asp:RadioButton ID="btnUseContext" runat="server" />
<asp:Panel ID="pnlContext" runat="server" />
<asp:Label ID="lblContextObserver" runat="server" />
<wfs:LorvavexContextList ID="ddlContextValue" runat="server" />
<asp:Panel ID="pnlAccessList" runat="server" />
<asp:Label ID="lblrole" runat="server" />
<wf:AccessList ID="listaacesso" runat="server" />
<asp:Button ID="btnok" runat="server" />
<input type="button" id="btncancel" runat="server" />
</form>
</html>
