<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.SelbeRa.UI.FormGridConfig" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<!DOCTYPE html>
<html>
<head runat="server"><title></title></head>
<body>
<form id="form1" runat="server">
<asp:ScriptManager runat="server"><Scripts><asp:ScriptReference Path="/WFResources/Themes/js/wf-admin.js" /></Scripts></asp:ScriptManager>
<p><asp:DropDownList ID="ddlForm" runat="server" AutoPostBack="true" /></p>
<asp:Literal ID="msg" runat="server" />
<telerik:RadGrid ID="grdFields" runat="server" AutoGenerateColumns="false"><MasterTableView><Columns>
<telerik:GridTemplateColumn UniqueName="Name"><ItemTemplate><asp:Label ID="lblName" runat="server" /><asp:HiddenField ID="hdMandatory" runat="server" /></ItemTemplate></telerik:GridTemplateColumn>
<telerik:GridTemplateColumn UniqueName="Display"><ItemTemplate><asp:CheckBox ID="chkShow" runat="server" /></ItemTemplate></telerik:GridTemplateColumn>
<telerik:GridTemplateColumn UniqueName="Title"><ItemTemplate><asp:TextBox ID="txtTitle" runat="server" /></ItemTemplate></telerik:GridTemplateColumn>
</Columns></MasterTableView></telerik:RadGrid>
<p><asp:Button ID="btnSave" runat="server" /> <asp:Button ID="btnCancel" runat="server" OnClientClick="CancelEdit(); return false;" /></p>
</form>
</body>
</html>
