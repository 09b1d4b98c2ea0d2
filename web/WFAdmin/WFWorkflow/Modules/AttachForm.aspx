<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.SelbeRa.WFWorkflow.AttachForm1" %>
<%@ Register TagPrefix="wfs" Namespace="DrataVia.WFWorkflow.Services.UI" Assembly="DrataVia.WFWorkflow.Services" %>
<html><head runat="server"><title></title></head><body><form id="form1" runat="server">
<asp:Label ID="lblModuleName" runat="server" />
<asp:Label ID="lblformname" runat="server" />
<asp:DropDownList ID="ddlForm" runat="server" />
<asp:Label ID="lblItemId" runat="server" />
<wfs:LorvavexValuePicker ID="ddlItemId" runat="server" />
<asp:Button ID="btnok" runat="server" />
<input type="button" id="btncancel" runat="server" />
</form></body></html>
