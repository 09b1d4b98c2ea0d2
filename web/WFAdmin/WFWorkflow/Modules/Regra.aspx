<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.Modules.UI.Regra" %>
<%@ Register Src="~/WFAdmin/WFWorkflow/Modules/RegraCondicao.ascx" TagPrefix="uc" TagName="RegraCondicao" %>
<html><head runat="server"><title></title></head><body><form id="form1" runat="server">
<asp:ScriptManager ID="ScriptManager1" runat="server" />
<asp:Label ID="lblModuleName" runat="server" />
<asp:Label ID="lblName" runat="server" />
<asp:TextBox ID="txtName" runat="server" />
<asp:RequiredFieldValidator ID="reqName" runat="server" ControlToValidate="txtName" />
<asp:UpdatePanel ID="pnlCondition" runat="server" />
<asp:Button ID="btnAddRule" runat="server" />
<div id="phConditions" runat="server"></div>
<asp:HiddenField ID="hidProcessId" runat="server" />
<asp:HiddenField ID="hidConditionId" runat="server" />
<uc:RegraCondicao ID="MainCondition" runat="server" />
<asp:Repeater ID="rptConditions" runat="server" />
<asp:Label ID="lblExitAs" runat="server" />
<asp:TextBox ID="txtExitName" runat="server" />
<asp:Button ID="btnSaveCondition" runat="server" />
<asp:Button ID="btnCancelCondition" runat="server" />
<asp:Label ID="lblConditions" runat="server" />
<asp:Label ID="lblNoConditions" runat="server" />
<asp:Repeater ID="rptRules" runat="server" />
<asp:CheckBox ID="includeelse" runat="server" />
<asp:Button ID="btnok" runat="server" />
<input type="button" id="btncancel" runat="server" />
</form></body></html>
