<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.Modules.UI.policies" %>
<html><head runat="server"><script type="text/javascript" src="../../../WFResources/Themes/js/wf-admin.js"></script><title></title></head><body><form id="form1" runat="server">
<input type="hidden" id="policyAliasWrongFormat" runat="server" />
<asp:Button ID="finalsubmit" runat="server" />
</form></body></html>
