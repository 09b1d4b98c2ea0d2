<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.SelbeRa.WFWorkflow.FormFiller" %>
<%@ Register TagPrefix="wfs" Namespace="DrataVia.WFWorkflow.Services.UI" Assembly="DrataVia.WFWorkflow.Services" %>
<html><head runat="server"><title></title></head><body><form id="form1" runat="server">
<asp:Label ID="lblModuleName" runat="server" />
<asp:Label ID="lblformname" runat="server" />
<asp:DropDownList ID="ddlForm" runat="server" />
<asp:Label ID="lblItemSelect" runat="server" />
<asp:DropDownList ID="ddlItemSelect" runat="server" />
<wfs:LorvavexValuePicker ID="ddlItemId" runat="server" />
<asp:CheckBox ID="chkUpdateParent" runat="server" />
<asp:PlaceHolder ID="phFields" runat="server" />
<asp:Label ID="lblFields" runat="server" />
<asp:DropDownList ID="ddlFormFields" runat="server" />
<asp:Label ID="lblEditFieldName" runat="server" />
<wfs:LorvavexValuePicker ID="formFieldValue" runat="server" />
<asp:Button ID="btnAdd" runat="server" />
<asp:Button ID="btnCancelEdit" runat="server" />
<asp:Repeater ID="rptFields" runat="server" />
<asp:Button ID="btnok" runat="server" />
<input type="button" id="btncancel" runat="server" />
</form></body></html>
