<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.Modules.UI.ProcedureOut" %>
<html><head runat="server"><title></title></head><body><form id="form1" runat="server">

</form></body></html>
