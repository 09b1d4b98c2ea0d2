<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.SelbeRa.WFWorkflow.FormsViewer" %>
<html><head runat="server"><title></title></head><body><form id="form1" runat="server">
<asp:ScriptManager ID="ScriptManager1" runat="server" />
<asp:PlaceHolder ID="PlhForms" runat="server" />
</form></body></html>
