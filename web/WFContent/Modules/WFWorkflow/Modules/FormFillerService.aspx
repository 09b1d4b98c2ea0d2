<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.SelbeRa.WFWorkflow.FormFillerService" %>
<html><head runat="server"><title></title></head><body><form id="form1" runat="server">

</form></body></html>
