<%@ Page Language="C#" AutoEventWireup="false" Inherits="Lorvavex.Forms.UI.LorvavexAnForm1" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<%@ Register TagPrefix="wfs" Namespace="DrataVia.WFWorkflow.Services.UI" Assembly="DrataVia.WFWorkflow.Services" %>
<!DOCTYPE html>
<html>
<head runat="server"><title></title></head>
<body>
<form id="form1" runat="server">
<asp:ScriptManager runat="server"><Scripts><asp:ScriptReference Path="/WFResources/Themes/js/wf-admin.js" /></Scripts></asp:ScriptManager>
<asp:Label ID="lblModuleName" runat="server" />
<asp:Label ID="lblFormSel" runat="server" />
<asp:DropDownList ID="ddlForms" runat="server" AutoPostBack="true" />
<asp:HyperLink ID="lnkNewForm" runat="server" />
<asp:PlaceHolder ID="phSelDIVs" runat="server">
<asp:Label ID="lblShowdivs" runat="server" />
<asp:CheckBoxList ID="chkShowDIVs" runat="server" />
<asp:Label ID="lblDisableDivs" runat="server" />
<asp:CheckBoxList ID="chkDisableDivs" runat="server" />
</asp:PlaceHolder>
<asp:CheckBox ID="chkChangeAlias" runat="server" AutoPostBack="true" />
<asp:Panel ID="pnlAttName" runat="server">
<asp:Label ID="lblAlias" runat="server" />
<asp:TextBox ID="txtAlias" runat="server" />
<asp:RegularExpressionValidator ID="vlAlias" runat="server" ControlToValidate="txtAlias" ValidationExpression="[A-Za-z0-9_]+" />
</asp:Panel>
<asp:Label ID="lblItemOpen" runat="server" />
<asp:DropDownList ID="ddlItemOpen" runat="server" AutoPostBack="true" />
<asp:Panel ID="pnlItemId" runat="server">
<asp:Label ID="lblItemId" runat="server" />
<wfs:LorvavexValuePicker ID="ddlItemId" runat="server" />
</asp:Panel>
<asp:Label ID="lblUser" runat="server" />
<wf:UserPicker ID="ddlUser" runat="server" />
<asp:Label ID="lblMailDest" runat="server" />
<wfs:LorvavexValuePicker ID="ddlMailDest" runat="server" />
<asp:Label ID="lblMailTitle" runat="server" />
<asp:TextBox ID="txtMailTitle" runat="server" />
<asp:Label ID="lblMailText" runat="server" />
<telerik:RadEditor ID="mailText" runat="server" />
<asp:Label ID="lblCloseText" runat="server" />
<telerik:RadEditor ID="closeText" runat="server" />
<asp:Button ID="btnok" runat="server" />
<input type="button" id="btncancel" runat="server" />
</form>
</body>
</html>
