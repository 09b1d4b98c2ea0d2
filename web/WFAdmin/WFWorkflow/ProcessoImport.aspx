<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.ProcessoImport" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<html>
<head runat="server"></head>
<form id="form1" runat="server">
<asp:ScriptManager runat="server" />
<asp:Panel ID="pnlStart" runat="server" />
<asp:Label ID="lblareadest" runat="server" />
<asp:Label ID="lblupload" runat="server" />
<telerik:RadAsyncUpload ID="fuarquivo" runat="server" />
<asp:Button ID="btnUploadOk" runat="server" />
<input type="button" id="btnUploadcancel" runat="server" />
<asp:Panel ID="pnlUpdate" runat="server" />
<asp:Label ID="lblupdate" runat="server" />
<asp:DropDownList ID="lstProcesses" runat="server" />
<asp:Button ID="btnokUpdate" runat="server" />
<asp:Panel ID="pnlConfirm" runat="server" />
<asp:Label ID="lblconfirm" runat="server" />
<asp:Repeater ID="rptActions" runat="server" />
<asp:Button ID="btnConfirmOk" runat="server" />
<input type="button" id="btnConfirmCancel" runat="server" />
<asp:UpdatePanel ID="updImportPanel" runat="server" />
<asp:Panel ID="pnlMapping" runat="server" />
<asp:Label ID="lblname" runat="server" />
<asp:TextBox ID="txtName" runat="server" />
<asp:RequiredFieldValidator ID="obrname" runat="server" ControlToValidate="txtName" />
<asp:Repeater ID="repRoles" runat="server" />
<asp:Repeater ID="repEntryPoints" runat="server" />
<asp:Repeater ID="repSLAs" runat="server" />
<asp:Button ID="btnOKImport" runat="server" />
<input type="button" id="btnCancelImport" runat="server" />
<asp:Panel ID="pnlResult" runat="server" />
<asp:Label ID="lblresultTitle" runat="server" />
<asp:Repeater ID="rptMessages" runat="server" />
<input type="button" id="btnClose" runat="server" />
</form>
</html>
