<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.SelbeRa.UI.FormsValidacao" %>
<!DOCTYPE html>
<html>
<head runat="server"><title></title></head>
<body>
<form id="form1" runat="server">
<asp:ScriptManager runat="server"><Scripts><asp:ScriptReference Path="/WFResources/Themes/js/wf-admin.js" /></Scripts></asp:ScriptManager>
<h4><asp:Literal ID="lblTipoCampo" runat="server" /></h4>
<asp:RadioButtonList ID="rblTipoCampo" runat="server" AutoPostBack="true"><asp:ListItem Value="nVarChar" Selected="true" /><asp:ListItem Value="DateTime" /><asp:ListItem Value="DateTimeFull" /><asp:ListItem Value="INT" /><asp:ListItem Value="Decimal" /></asp:RadioButtonList>
<asp:PlaceHolder ID="pnlTexto" runat="server">
<h4><asp:Literal ID="lblValidacao" runat="server" /></h4>
<asp:RadioButtonList ID="rblValidacao" runat="server" AutoPostBack="true"><asp:ListItem Value="" Selected="true" /><asp:ListItem Value="CPF" /><asp:ListItem Value="CNPJ" /><asp:ListItem Value="ExpressaoRegular" /></asp:RadioButtonList>
<asp:PlaceHolder ID="pnlExpressaoRegular" runat="server">
<p><asp:Label ID="lblExpressao" runat="server" /> <asp:TextBox ID="txtExpressao" runat="server" /> <asp:Label ID="lblOu" runat="server" /> <asp:DropDownList ID="ddlExpressao" runat="server" /></p>
</asp:PlaceHolder>
</asp:PlaceHolder>
<asp:PlaceHolder ID="pnlDate" runat="server">
<p><asp:CheckBox ID="chkRange" runat="server" AutoPostBack="true" /></p>
<asp:PlaceHolder ID="pnlRangeData" runat="server">
<p><asp:Label ID="lblDataInicial" runat="server" /> <asp:DropDownList ID="ddlDataInicial" runat="server" AutoPostBack="true" /> <asp:TextBox ID="txtDataInicial" runat="server" /></p>
<p><asp:Label ID="lblDataFinal" runat="server" /> <asp:DropDownList ID="ddlDataFinal" runat="server" AutoPostBack="true" /> <asp:TextBox ID="txtDataFinal" runat="server" /></p>
</asp:PlaceHolder>
</asp:PlaceHolder>
<asp:PlaceHolder ID="pnlDecimal" runat="server" Visible="false">
<p><asp:Label ID="lblDecimalPrecision" runat="server" /> <asp:TextBox ID="txtprecision" runat="server" /></p>
</asp:PlaceHolder>
<p><asp:Button ID="btnSalvar" runat="server" /> <asp:Button ID="btnCancela" runat="server" /></p>
</form>
</body>
</html>
