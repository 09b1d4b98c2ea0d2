<%@ Page Language="C#" AutoEventWireup="false" Inherits="Lorvavex.Forms.UI.ZFFormContainer" %>
<%@ Register TagPrefix="lfe" Namespace="Lorvavex.Forms.Engine.ServerControls" Assembly="Lorvavex.Forms.Engine" %>
<!DOCTYPE html>
<html>
<head runat="server"><title></title></head>
<body>
<form id="form1" runat="server">
<asp:ScriptManager runat="server"><Scripts><asp:ScriptReference Path="/WFResources/Themes/js/wf-admin.js" /><asp:ScriptReference Path="/WFResources/Themes/js/forms-editor.js" /></Scripts></asp:ScriptManager>
<lfe:FormLoader ID="flFormControl" runat="server" />
</form>
</body>
</html>
