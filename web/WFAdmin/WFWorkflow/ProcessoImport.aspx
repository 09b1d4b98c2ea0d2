<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.ProcessoImport" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<html>
<head runat="server"></head>
<form id="form1" runat="server">
<asp:ScriptManager runat="server"><Scripts><asp:ScriptReference Path="/WFResources/Themes/js/wf-admin.js" /></Scripts></asp:ScriptManager>
<asp:Panel ID="pnlStart" runat="server">
<asp:Label ID="lblareadest" runat="server" />
<asp:Label ID="lblupload" runat="server" />
<telerik:RadAsyncUpload ID="fuarquivo" runat="server" />
<asp:Button ID="btnUploadOk" runat="server" />
<input type="button" id="btnUploadcancel" runat="server" />
</asp:Panel>
<asp:Panel ID="pnlUpdate" runat="server">
<asp:Label ID="lblupdate" runat="server" AssociatedControlID="lstProcesses" />
<asp:DropDownList ID="lstProcesses" runat="server" />
<asp:Button ID="btnokUpdate" runat="server" />
</asp:Panel>
<asp:Panel ID="pnlConfirm" runat="server">
<asp:Label ID="lblconfirm" runat="server" />
<asp:Repeater ID="rptActions" runat="server">
<ItemTemplate><div><asp:Label ID="lbltype" runat="server" /> <asp:Label ID="lblMessage" runat="server" /></div></ItemTemplate>
</asp:Repeater>
<asp:Button ID="btnConfirmOk" runat="server" />
<input type="button" id="btnConfirmCancel" runat="server" />
</asp:Panel>
<asp:UpdatePanel ID="updImportPanel" runat="server" />
<asp:Panel ID="pnlMapping" runat="server">
<asp:Label ID="lblname" runat="server" AssociatedControlID="txtName" />
<asp:TextBox ID="txtName" runat="server" />
<asp:RequiredFieldValidator ID="obrname" runat="server" ControlToValidate="txtName" />
<asp:Repeater ID="repRoles" runat="server">
<HeaderTemplate><asp:Label ID="lblname" runat="server" /></HeaderTemplate>
<ItemTemplate><div><span id="rolesicon" runat="server"></span><asp:Label ID="lblname" runat="server" /><asp:HiddenField ID="itemValue" runat="server" />
<wf:UserPicker ID="impUserPicker" runat="server" /><wf:RolePicker ID="impRolePicker" runat="server" /><wf:RoleGroupPicker ID="impRoleGroupPicker" runat="server" /></div></ItemTemplate>
</asp:Repeater>
<asp:Repeater ID="repEntryPoints" runat="server">
<HeaderTemplate><asp:Label ID="lblname" runat="server" /></HeaderTemplate>
<ItemTemplate><div><asp:Label ID="lblname" runat="server" /><asp:HiddenField ID="itemValue" runat="server" /><asp:DropDownList ID="lstEntradas" runat="server" /></div></ItemTemplate>
</asp:Repeater>
<asp:Repeater ID="repSLAs" runat="server">
<HeaderTemplate><asp:Label ID="lblname" runat="server" /></HeaderTemplate>
<ItemTemplate><div><asp:Label ID="lblname" runat="server" /><asp:HiddenField ID="itemValue" runat="server" /><asp:DropDownList ID="lstSLAs" runat="server" /></div></ItemTemplate>
</asp:Repeater>
<asp:Button ID="btnOKImport" runat="server" />
<input type="button" id="btnCancelImport" runat="server" />
</asp:Panel>
<asp:Panel ID="pnlResult" runat="server" Visible="false">
<asp:Label ID="lblresultTitle" runat="server" />
<asp:Repeater ID="rptMessages" runat="server">
<ItemTemplate><div><asp:Label ID="lbltype" runat="server" /> <asp:Label ID="lblMessage" runat="server" /></div></ItemTemplate>
</asp:Repeater>
<input type="button" id="btnClose" runat="server" />
</asp:Panel>
</form>
</html>
