<%@ Page Language="C#" AutoEventWireup="false" Inherits="Lorvavex.Forms.UI.nuevosConfig" %>
<%@ Register TagPrefix="lfe" Namespace="Lorvavex.Forms.Engine.ServerControls" Assembly="Lorvavex.Forms.Engine" %>
<%@ Register TagPrefix="vrc" Namespace="DrataVia.ValdaRex.Controls.Content" Assembly="DrataVia.ValdaRex.Controls" %>
<!DOCTYPE html>
<html>
<head runat="server"><title></title></head>
<body>
<form id="form1" runat="server">
<asp:ScriptManager runat="server"><Scripts><asp:ScriptReference Path="/WFResources/Themes/js/forms-editor.js" /></Scripts></asp:ScriptManager>
<vrc:PageBanner ID="WFPageBanner" runat="server" />
<img id="imagelogo" runat="server" />
<img id="imagelogo2" runat="server" />
<asp:Literal ID="litTitle1" runat="server" />
<asp:Literal ID="litTitle2" runat="server" />
<lfe:FormLoader ID="LorvavexFormContainer" runat="server" />
<asp:Literal ID="litCloseMessage" runat="server" />
</form>
</body>
</html>
