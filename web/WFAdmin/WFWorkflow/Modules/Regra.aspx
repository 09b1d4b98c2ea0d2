<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.Modules.UI.Regra" %>
<%@ Register Src="~/WFAdmin/WFWorkflow/Modules/RegraCondicao.ascx" TagPrefix="uc" TagName="RegraCondicao" %>
<html><head runat="server"><script type="text/javascript" src="../../../WFResources/Themes/js/wf-admin.js"></script><title></title></head><body><form id="form1" runat="server">
<asp:ScriptManager ID="ScriptManager1" runat="server" />
<asp:Label ID="lblModuleName" runat="server" />
<asp:Label ID="lblName" runat="server" />
<asp:TextBox ID="txtName" runat="server" />
<asp:RequiredFieldValidator ID="reqName" runat="server" ControlToValidate="txtName" />
<asp:UpdatePanel ID="pnlCondition" runat="server"><ContentTemplate>
<asp:Button ID="btnAddRule" runat="server" CausesValidation="false" />
<div id="phConditions" runat="server">
<asp:HiddenField ID="hidProcessId" runat="server" />
<asp:HiddenField ID="hidConditionId" runat="server" />
<uc:RegraCondicao ID="MainCondition" runat="server" />
<asp:Repeater ID="rptConditions" runat="server">
<ItemTemplate><uc:RegraCondicao ID="AditionalCondition" runat="server" /></ItemTemplate>
</asp:Repeater>
<asp:Label ID="lblExitAs" runat="server" />
<asp:TextBox ID="txtExitName" runat="server" />
<asp:Button ID="btnSaveCondition" runat="server" CausesValidation="false" />
<asp:Button ID="btnCancelCondition" runat="server" CausesValidation="false" />
</div>
<asp:Label ID="lblConditions" runat="server" />
<asp:Label ID="lblNoConditions" runat="server" />
<asp:Repeater ID="rptRules" runat="server">
<ItemTemplate><div><asp:Label ID="lblExitName" runat="server" />: <asp:Label ID="lblRuleText" runat="server" /> <asp:LinkButton ID="btnEditRule" runat="server" Text="Edit" CausesValidation="false" /> <asp:LinkButton ID="btnDeleteRule" runat="server" Text="X" CausesValidation="false" /> <asp:LinkButton ID="btnMoveUp" runat="server" Text="&#8593;" CausesValidation="false" /> <asp:LinkButton ID="btnMoveDown" runat="server" Text="&#8595;" CausesValidation="false" /></div></ItemTemplate>
</asp:Repeater>
</ContentTemplate></asp:UpdatePanel>
<asp:CheckBox ID="includeelse" runat="server" />
<asp:Button ID="btnok" runat="server" />
<input type="button" id="btncancel" runat="server" />
</form></body></html>
