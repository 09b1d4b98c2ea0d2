<%@ Page Language="C#" AutoEventWireup="false" Inherits="Lorvavex.Forms.UI.FormEdit" %>
<%@ Register Src="~/WFAdmin/LorvavexForms/Editor/Controls/FormSettings.ascx" TagPrefix="uc" TagName="FormSettings" %>
<%@ Register Src="~/WFControls/TagHeadAdmin.ascx" TagPrefix="uc" TagName="TagHeadAdmin" %>
<!DOCTYPE html>
<html>
<head runat="server"><title></title><uc:TagHeadAdmin ID="TagHeadAdmin" runat="server" /></head>
<body>
<form id="form1" runat="server">
<asp:ScriptManager runat="server"><Scripts><asp:ScriptReference Path="/WFResources/Themes/js/forms-editor.js" /></Scripts></asp:ScriptManager>
<asp:Literal ID="ltTitle" runat="server" />
<uc:FormSettings ID="FormSettings" runat="server" />
</form>
</body>
</html>
