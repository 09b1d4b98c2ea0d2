<%@ Page Language="C#" AutoEventWireup="false" Inherits="SELVILOR.Alvitix.UI.AlvitixTest" %>
<!DOCTYPE html>
<html>
<head runat="server"></head>
<body>
<form runat="server">
<asp:ScriptManager runat="server" />
<asp:PlaceHolder ID="phForm" runat="server" />
<asp:Panel ID="pnlMessages" runat="server"><asp:Label ID="lblMessageTitle" runat="server" /><asp:Label ID="lblMessageContent" runat="server" /></asp:Panel>
<asp:HiddenField ID="hidFormId" runat="server" />
<div id="k" runat="server"></div>
</form>
</body>
</html>
