<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.ItemInfo" %>
<%@ Register TagPrefix="wfs" Namespace="DrataVia.WFWorkflow.Services.UI" Assembly="DrataVia.WFWorkflow.Services" %>
<html>
<head runat="server"></head>
<script type="text/javascript" src="../../../WFResources/Themes/js/wf-admin.js"></script>
<form id="form1" runat="server">
<asp:Label ID="lblModuleName" runat="server" />
<asp:Label ID="lblnome" runat="server" />
<asp:TextBox ID="txtnome" runat="server" />
<asp:CheckBox ID="chkUpdateMain" runat="server" AutoPostBack="true" OnCheckedChanged="chkUpdateMain_CheckedChanged" />
<asp:Label ID="lblSubprocessName" runat="server" />
<asp:TextBox ID="txtSubProcessName" runat="server" />
<asp:Label ID="lblNomeItem" runat="server" />
<asp:TextBox ID="txtNomeItem" runat="server" />
<asp:Label ID="lblstatus" runat="server" />
<asp:TextBox ID="txtstatus" runat="server" />
<asp:Label ID="lblPrioridade" runat="server" />
<asp:DropDownList ID="ddlPrioridade" runat="server" />
<asp:Label ID="lblItemParam1" runat="server" />
<wfs:LorvavexContextList ID="ddlParam1" runat="server" />
<asp:Label ID="lblItemParam2" runat="server" />
<wfs:LorvavexContextList ID="ddlParam2" runat="server" />
<asp:Label ID="lblItemParam3" runat="server" />
<wfs:LorvavexContextList ID="ddlParam3" runat="server" />
<asp:Label ID="lblItemParam4" runat="server" />
<wfs:LorvavexContextList ID="ddlParam4" runat="server" />
<asp:Label ID="lblItemParam5" runat="server" />
<wfs:LorvavexContextList ID="ddlParam5" runat="server" />
<asp:Label ID="lblItemParam6" runat="server" />
<wfs:LorvavexContextList ID="ddlParam6" runat="server" />
<asp:Label ID="lblItemParam7" runat="server" />
<wfs:LorvavexContextList ID="ddlParam7" runat="server" />
<asp:Label ID="lblItemParam8" runat="server" />
<wfs:LorvavexContextList ID="ddlParam8" runat="server" />
<asp:Label ID="lblItemParam9" runat="server" />
<wfs:LorvavexContextList ID="ddlParam9" runat="server" />
<asp:Label ID="lblItemParam10" runat="server" />
<wfs:LorvavexContextList ID="ddlParam10" runat="server" />
<asp:Button ID="btnok" runat="server" />
<input type="button" id="btncancel" runat="server" />
</form>
</html>
