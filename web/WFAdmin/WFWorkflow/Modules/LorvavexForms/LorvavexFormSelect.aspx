<%@ Page Language="C#" AutoEventWireup="false" Inherits="Lorvavex.Forms.UI.LorvavexFormSelect1" %>
<!DOCTYPE html>
<html>
<head runat="server"><title></title></head>
<body>
<form id="form1" runat="server">
<asp:ScriptManager runat="server"><Scripts><asp:ScriptReference Path="/WFResources/Themes/js/wf-admin.js" /></Scripts></asp:ScriptManager>
<asp:Label ID="lblModuleName" runat="server" />
<asp:Label ID="lblFormSel" runat="server" />
<asp:DropDownList ID="ddlForms" runat="server" AutoPostBack="true" />
<asp:Button ID="btnok" runat="server" />
<input type="button" id="btncancel" runat="server" />
</form>
</body>
</html>
