<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.SelbeRa.UI.FormsChildContainer" %>
<!DOCTYPE html>
<html>
<head runat="server"><title></title></head>
<body>
<form id="form1" runat="server">
<asp:ScriptManager runat="server" />
<asp:PlaceHolder ID="pchForm" runat="server" />
<asp:PlaceHolder ID="lblPostBack" runat="server" />
</form>
</body>
</html>
