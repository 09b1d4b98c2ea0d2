<%@ Page Language="C#" AutoEventWireup="false" Inherits="Lorvavex.Forms.UI.LorvavexFormData1" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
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
<asp:CheckBox ID="chkChangeAlias" runat="server" AutoPostBack="true" />
<asp:Panel ID="pnlAttName" runat="server">
<asp:Label ID="lblAlias" runat="server" />
<asp:TextBox ID="txtAlias" runat="server" />
<asp:RegularExpressionValidator ID="vlAlias" runat="server" ControlToValidate="txtAlias" ValidationExpression="[A-Za-z0-9_]+" />
</asp:Panel>
<asp:CheckBox ID="chkSaveJSON" runat="server" />
<asp:CheckBox ID="chkSingleItem" runat="server" />
<asp:Panel ID="pnlFilters" runat="server">
<asp:Label ID="lblAddFilter" runat="server" />
<asp:DropDownList ID="ddlFilterFields" runat="server" />
<asp:DropDownList ID="ddlOperation" runat="server"><asp:ListItem Value="==" /><asp:ListItem Value="!=" /><asp:ListItem Value="&gt;" /><asp:ListItem Value="&gt;=" /><asp:ListItem Value="&lt;" /><asp:ListItem Value="&lt;=" /></asp:DropDownList>
<wfs:LorvavexValuePicker ID="ctxOpValue" runat="server" />
<asp:Button ID="btnAddFilter" runat="server" />
<telerik:RadGrid ID="grdFilter" runat="server"><MasterTableView><Columns><telerik:GridTemplateColumn UniqueName="TPL"><ItemTemplate><asp:HiddenField ID="hidIdentifier" runat="server" /><asp:Label ID="lblExpression" runat="server" /><asp:ImageButton ID="btnDel" runat="server" AlternateText="x" /></ItemTemplate></telerik:GridTemplateColumn></Columns></MasterTableView></telerik:RadGrid>
</asp:Panel>
<asp:Button ID="btnok" runat="server" />
<input type="button" id="btncancel" runat="server" />
</form>
</body>
</html>
