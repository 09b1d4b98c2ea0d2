<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.SelbeRa.UI.FormsItems" %>
<!DOCTYPE html>
<html>
<head runat="server"><title></title></head>
<body>
<form id="form1" runat="server">
<asp:ScriptManager runat="server"><Scripts><asp:ScriptReference Path="/WFResources/Themes/js/wf-admin.js" /></Scripts></asp:ScriptManager>
<p><asp:Label ID="lblTituloItem" runat="server" AssociatedControlID="txtTituloItem" /> <asp:TextBox ID="txtTituloItem" runat="server" /></p>
<p><asp:Label ID="lblValorItem" runat="server" AssociatedControlID="txtValorItem" /> <asp:TextBox ID="txtValorItem" runat="server" /></p>
<asp:PlaceHolder ID="phCreateDependency" runat="server" Visible="false">
<p><asp:CheckBox ID="checkCreateDependency" runat="server" AutoPostBack="true" /></p>
<asp:PlaceHolder ID="phDependencies" runat="server" Visible="false">
<p><asp:Label ID="lblDependency" runat="server" /> <asp:RadioButtonList ID="checkDependency" runat="server" RepeatDirection="Horizontal" /> <asp:DropDownList ID="ddlDependency" runat="server" /></p>
</asp:PlaceHolder>
</asp:PlaceHolder>
<p><asp:Button ID="btnAddItem" runat="server" /> <asp:Button ID="btnOKItem" runat="server" Visible="false" /> <asp:Button ID="btnCancelItem" runat="server" Visible="false" /></p>
<p><asp:Label ID="lblItens" runat="server" /></p>
<asp:ListBox ID="lstBoxSelect" runat="server" Rows="8" />
<asp:ImageButton ID="btnSetaAcimaItem" runat="server" AlternateText="Up" />
<asp:ImageButton ID="btnSetaAbaixoItem" runat="server" AlternateText="Down" />
<asp:ImageButton ID="btnExcluiItemSelect" runat="server" AlternateText="Delete" />
<asp:ImageButton ID="btnEditaItem" runat="server" AlternateText="Edit" />
<p><asp:Label ID="lblErro" runat="server" Visible="false" /></p>
<p><asp:Button ID="btnOK" runat="server" /> <asp:Button ID="btnCancela" runat="server" /></p>
</form>
</body>
</html>
