<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.SelbeRa.WFWorkflow.FormFiller" %>
<%@ Register TagPrefix="wfs" Namespace="DrataVia.WFWorkflow.Services.UI" Assembly="DrataVia.WFWorkflow.Services" %>
<html><head runat="server"><title></title></head><body>
<form id="form1" runat="server">
<asp:ScriptManager runat="server"><Scripts><asp:ScriptReference Path="/WFResources/Themes/js/wf-admin.js" /></Scripts></asp:ScriptManager>
<asp:Label ID="lblModuleName" runat="server" />
<p><asp:Label ID="lblformname" runat="server" /> <asp:DropDownList ID="ddlForm" runat="server" AutoPostBack="true" /></p>
<p><asp:Label ID="lblItemSelect" runat="server" /> <asp:DropDownList ID="ddlItemSelect" runat="server" AutoPostBack="true" /> <wfs:LorvavexValuePicker ID="ddlItemId" runat="server" /></p>
<p><asp:CheckBox ID="chkUpdateParent" runat="server" /></p>
<asp:PlaceHolder ID="phFields" runat="server" Visible="false">
<p><asp:Label ID="lblFields" runat="server" /> <asp:DropDownList ID="ddlFormFields" runat="server" /> <asp:Label ID="lblEditFieldName" runat="server" Visible="false" />
<wfs:LorvavexValuePicker ID="formFieldValue" runat="server" />
<asp:Button ID="btnAdd" runat="server" /> <asp:Button ID="btnCancelEdit" runat="server" Visible="false" /></p>
<asp:Repeater ID="rptFields" runat="server">
<HeaderTemplate><table></HeaderTemplate>
<ItemTemplate><tr><td><asp:Label ID="lblFieldName" runat="server" /></td><td><asp:Image ID="imgIcon" runat="server" /> <asp:Label ID="lblFieldValue" runat="server" /></td><td><asp:ImageButton ID="editField" runat="server" AlternateText="Edit" /> <asp:ImageButton ID="removeField" runat="server" AlternateText="Remove" /></td></tr></ItemTemplate>
<FooterTemplate></table></FooterTemplate>
</asp:Repeater>
</asp:PlaceHolder>
<p><asp:Button ID="btnok" runat="server" /> <input type="button" id="btncancel" runat="server" /></p>
</form></body></html>
