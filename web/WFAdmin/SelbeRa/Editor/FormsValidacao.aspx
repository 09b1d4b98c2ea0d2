<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.SelbeRa.UI.FormsValidacao" %>
<!DOCTYPE html>
<html>
<head runat="server"><title></title></head>
<body>
<form id="form1" runat="server">
<asp:ScriptManager runat="server" />
<asp:Literal ID="lblTipoCampo" runat="server" />
<asp:RadioButtonList ID="rblTipoCampo" runat="server" />
<asp:PlaceHolder ID="pnlTexto" runat="server" />
<asp:Literal ID="lblValidacao" runat="server" />
<asp:RadioButtonList ID="rblValidacao" runat="server" />
<asp:PlaceHolder ID="pnlExpressaoRegular" runat="server" />
<asp:Label ID="lblExpressao" runat="server" />
<asp:TextBox ID="txtExpressao" runat="server" />
<asp:Label ID="lblOu" runat="server" />
<asp:DropDownList ID="ddlExpressao" runat="server" />
<asp:PlaceHolder ID="pnlDate" runat="server" />
<asp:CheckBox ID="chkRange" runat="server" />
<asp:PlaceHolder ID="pnlDecimal" runat="server" />
<asp:Label ID="lblDecimalPrecision" runat="server" />
<asp:TextBox ID="txtprecision" runat="server" />
<asp:PlaceHolder ID="pnlRangeData" runat="server" />
<asp:Label ID="lblDataInicial" runat="server" />
<asp:DropDownList ID="ddlDataInicial" runat="server" />
<asp:TextBox ID="txtDataInicial" runat="server" />
<asp:Label ID="lblDataFinal" runat="server" />
<asp:DropDownList ID="ddlDataFinal" runat="server" />
<asp:TextBox ID="txtDataFinal" runat="server" />
<asp:Button ID="btnSalvar" runat="server" />
<asp:Button ID="btnCancela" runat="server" />
</form>
</body>
</html>
