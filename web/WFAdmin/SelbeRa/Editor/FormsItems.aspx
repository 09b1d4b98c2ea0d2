<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.SelbeRa.UI.FormsItems" %>
<!DOCTYPE html>
<html>
<head runat="server"><title></title></head>
<body>
<form id="form1" runat="server">
<asp:ScriptManager runat="server" />
<asp:Label ID="lblTituloItem" runat="server" />
<asp:TextBox ID="txtTituloItem" runat="server" />
<asp:Label ID="lblValorItem" runat="server" />
<asp:TextBox ID="txtValorItem" runat="server" />
<asp:PlaceHolder ID="phCreateDependency" runat="server" />
<asp:CheckBox ID="checkCreateDependency" runat="server" />
<asp:PlaceHolder ID="phDependencies" runat="server" />
<asp:Label ID="lblDependency" runat="server" />
<asp:RadioButtonList ID="checkDependency" runat="server" />
<asp:DropDownList ID="ddlDependency" runat="server" />
<asp:Button ID="btnAddItem" runat="server" />
<asp:Button ID="btnOKItem" runat="server" />
<asp:Button ID="btnCancelItem" runat="server" />
<asp:Label ID="lblItens" runat="server" />
<asp:ListBox ID="lstBoxSelect" runat="server" />
<asp:ImageButton ID="btnSetaAcimaItem" runat="server" />
<asp:ImageButton ID="btnSetaAbaixoItem" runat="server" />
<asp:ImageButton ID="btnExcluiItemSelect" runat="server" />
<asp:ImageButton ID="btnEditaItem" runat="server" />
<asp:Label ID="lblErro" runat="server" />
<asp:Button ID="btnOK" runat="server" />
<asp:Button ID="btnCancela" runat="server" />
</form>
</body>
</html>
