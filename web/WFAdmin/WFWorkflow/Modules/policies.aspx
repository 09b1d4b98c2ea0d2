<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.Modules.UI.policies" %>
<html><head runat="server"><title></title></head><body><form id="form1" runat="server">
<input type="hidden" id="policyAliasWrongFormat" runat="server" />
<asp:Button ID="finalsubmit" runat="server" />
</form></body></html>
