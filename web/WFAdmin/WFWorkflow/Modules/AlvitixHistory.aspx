<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.SelbeRa.WFWorkflow.AlvitixHistory" %>
<html><head runat="server"><title></title></head><body>
<form id="form1" runat="server">
<asp:ScriptManager runat="server"><Scripts><asp:ScriptReference Path="/WFResources/Themes/js/wf-admin.js" /></Scripts></asp:ScriptManager>
<asp:Label ID="lblModuleName" runat="server" />
<asp:Label ID="lblName" runat="server" />
<asp:TextBox ID="txtName" runat="server" />
<asp:Label ID="lblSelect" runat="server" />
<asp:DropDownList ID="ddlSelect" runat="server" />
<asp:Label ID="lblXslTemplate" runat="server" />
<asp:DropDownList ID="ddlXslTemplate" runat="server" />
<asp:Label ID="lblLastExec" runat="server" />
<asp:RadioButtonList ID="rblLastExec" runat="server" RepeatDirection="Horizontal"><asp:ListItem Value="All" /><asp:ListItem Value="Latest" /></asp:RadioButtonList>
<asp:Button ID="btnok" runat="server" />
<input type="button" id="btncancel" runat="server" />
</form></body></html>
