<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.ItemSLA" %>
<html>
<head runat="server"></head>
<form id="form1" runat="server">
<asp:ScriptManager runat="server" />
<asp:Label ID="lblModuleName" runat="server" />
<asp:UpdatePanel ID="pnlConfig" runat="server" />
<asp:Label ID="lblnome" runat="server" />
<asp:TextBox ID="txtnome" runat="server" />
<asp:Label ID="lblType" runat="server" />
<asp:RadioButtonList ID="selType" runat="server" />
<div id="selSteps" runat="server"></div>
<asp:Label ID="lblStepName" runat="server" />
<asp:DropDownList ID="ddlStep" runat="server" />
<asp:Repeater ID="rptSLA" runat="server" />
<asp:Button ID="btnok" runat="server" />
<input type="button" id="btncancel" runat="server" />
</form>
</html>
