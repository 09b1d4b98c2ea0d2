<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.SelbeRa.UI.FormTest" %>
<!DOCTYPE html>
<html>
<head runat="server"><title></title></head>
<body>
<form id="form1" runat="server">
<asp:ScriptManager runat="server" />
<asp:TextBox ID="breaklineinputhidden" runat="server" />
<asp:PlaceHolder ID="PlhForms" runat="server" />
</form>
</body>
</html>
