<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.ProcessoPadrao" %>
<html>
<head runat="server"></head>
<form id="form1" runat="server">
<asp:Label ID="lblarquivamento" runat="server" />
<asp:TextBox ID="txtarquivamento" runat="server" />
<asp:RegularExpressionValidator ID="vlarquivamento" runat="server" Visible="false" />
<asp:CheckBox ID="chkskipdup" runat="server" />
<asp:Label ID="lbltituloitem" runat="server" />
<asp:TextBox ID="txttituloitem" runat="server" />
<asp:Label ID="lblJornada" runat="server" />
<asp:Label ID="lblsegsex" runat="server" />
<asp:TextBox ID="txtsegsexini" runat="server" />
<asp:Label ID="lbla1" runat="server" />
<asp:TextBox ID="txtsegsexfim" runat="server" />
<asp:RegularExpressionValidator ID="vlsegsexini" runat="server" Visible="false" />
<asp:RegularExpressionValidator ID="vlsegsexfim" runat="server" Visible="false" />
<asp:Label ID="lblsabado" runat="server" />
<asp:TextBox ID="txtsabadoini" runat="server" />
<asp:Label ID="lbla2" runat="server" />
<asp:TextBox ID="txtsabadofim" runat="server" />
<asp:RegularExpressionValidator ID="vlsabadoini" runat="server" Visible="false" />
<asp:RegularExpressionValidator ID="vlsabadofim" runat="server" Visible="false" />
<asp:Label ID="lbldomingo" runat="server" />
<asp:TextBox ID="txtdomingoini" runat="server" />
<asp:Label ID="lbla3" runat="server" />
<asp:TextBox ID="txtdomingofim" runat="server" />
<asp:RegularExpressionValidator ID="vldomingoini" runat="server" ControlToValidate="txtdomingoini" ValidationExpression="([01]?\d|2[0-3]):[0-5]\d" />
<asp:RegularExpressionValidator ID="vldomingofim" runat="server" ControlToValidate="txtdomingofim" ValidationExpression="([01]?\d|2[0-3]):[0-5]\d" />
<asp:Button ID="btnok" runat="server" />
</form>
</html>
