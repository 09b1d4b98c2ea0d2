<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.SeldaNia.UI.FormsEdit" %>
<!DOCTYPE html>
<html>
<head runat="server"></head>
<body>
<form runat="server">
<asp:ScriptManager runat="server" />
<asp:PlaceHolder ID="PlhForms" runat="server" />
</form>
</body>
</html>
