<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.SelbeRa.UI.FormsSubForms" %>
<!DOCTYPE html>
<html>
<head runat="server"><title></title></head>
<body>
<form id="form1" runat="server">
<asp:ScriptManager runat="server" />
<asp:Label ID="lblFormSel" runat="server" />
<asp:DropDownList ID="ddlForm" runat="server" />
<asp:Label ID="lblFields" runat="server" />
<asp:DataGrid ID="dtgFormChild" runat="server" />
<asp:Button ID="btnSalvar" runat="server" />
<asp:Button ID="btnCancela" runat="server" />
</form>
</body>
</html>
