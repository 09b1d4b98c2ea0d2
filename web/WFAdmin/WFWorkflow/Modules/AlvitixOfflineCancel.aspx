<%@ Page Language="C#" AutoEventWireup="false" Inherits="SELVILOR.Alvitix.Lorvavex.AlvitixOfflineCancel1" %>
<!DOCTYPE html>
<html>
<head runat="server"></head>
<body>
<form runat="server">
<asp:ScriptManager runat="server" />
<asp:Label ID="lblModuleName" runat="server" />
<asp:Label ID="lblformname" runat="server" />
<asp:DropDownList ID="ddlForms" runat="server" />
<asp:Button ID="btnok" runat="server" />
<input id="btncancel" runat="server" type="button" />
</form>
</body>
</html>
