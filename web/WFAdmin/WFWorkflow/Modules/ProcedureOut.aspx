<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.Modules.UI.ProcedureOut" %>
<html><head runat="server"><script type="text/javascript" src="../../../WFResources/Themes/js/wf-admin.js"></script><title></title></head><body><form id="form1" runat="server">

</form></body></html>
