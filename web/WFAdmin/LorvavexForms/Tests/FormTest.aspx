<%@ Page Language="C#" AutoEventWireup="false" Inherits="Lorvavex.Forms.UI.FormTest" %>
<%@ Register Src="~/WFAdmin/LorvavexForms/Editor/Controls/FormTestConfig.ascx" TagPrefix="uc" TagName="FormTestConfig" %>
<%@ Register TagPrefix="lfe" Namespace="Lorvavex.Forms.Engine.ServerControls" Assembly="Lorvavex.Forms.Engine" %>
<!DOCTYPE html>
<html>
<head runat="server"><title></title></head>
<body>
<form id="form1" runat="server">
<asp:ScriptManager runat="server"><Scripts><asp:ScriptReference Path="/WFResources/Themes/js/wf-admin.js" /><asp:ScriptReference Path="/WFResources/Themes/js/forms-editor.js" /></Scripts></asp:ScriptManager>
<uc:FormTestConfig ID="FormTestConfig" runat="server" />
<asp:Literal ID="lblTitle" runat="server" />
<asp:PlaceHolder ID="phPendencies" runat="server">
<asp:Literal ID="lblActions" runat="server" />
<asp:Repeater ID="rptActions" runat="server"><ItemTemplate><div><asp:Label ID="lblActionItem" runat="server" /></div></ItemTemplate></asp:Repeater>
</asp:PlaceHolder>
<lfe:FormLoader ID="TestForm" runat="server" />
<asp:PlaceHolder ID="phresult" runat="server">
<asp:Literal ID="resulttitle" runat="server" />
<asp:Literal ID="lblTableName" runat="server" />
<pre><asp:Literal ID="litContent" runat="server" /></pre>
<asp:Button ID="btnAgain" runat="server" />
</asp:PlaceHolder>
<asp:Button ID="btnClose" runat="server" />
</form>
</body>
</html>
