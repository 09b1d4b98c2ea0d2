<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.SelbeRa.UI.FormContainer1" %>
<%@ Register TagPrefix="vrcc" Namespace="DrataVia.ValdaRex.Controls.Content" Assembly="DrataVia.ValdaRex.Controls" %>
<%@ Register Src="~/WFControls/SelbeRa/FormPicker.ascx" TagPrefix="uc" TagName="FormPicker" %>
<%@ Register Src="~/WFControls/URLPicker.ascx" TagPrefix="uc" TagName="URLPicker" %>
<!DOCTYPE html>
<html>
<head runat="server"><title></title></head>
<body>
<form id="form1" runat="server">
<asp:ScriptManager runat="server"><Scripts><asp:ScriptReference Path="/WFResources/Themes/js/wf-admin.js" /></Scripts></asp:ScriptManager>
<vrcc:EditorManager ID="EditorManager1" runat="server" />
<uc:FormPicker ID="fpkSelForm" runat="server" />
<asp:Label ID="lblEndingText" runat="server" />
<asp:TextBox ID="txtEndingText" runat="server" />
<asp:Label ID="lblUrlRedirect" runat="server" />
<uc:URLPicker ID="urlpkURL" runat="server" />
<asp:CheckBox ID="chksendemail" runat="server" />
<asp:Label ID="lblmailtitle" runat="server" />
<asp:TextBox ID="txtmailtitle" runat="server" />
<asp:Label ID="lblemaildest" runat="server" />
<asp:TextBox ID="txtemaildest" runat="server" />
<asp:Label ID="lblemailfield" runat="server" />
<asp:TextBox ID="txtemailfield" runat="server" />
<asp:Button ID="btnok" runat="server" />
<input type="button" id="btncancel" runat="server" onclick="CancelEdit();" />
</form>
</body>
</html>
