<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.SelbeRa.UI.FormSettings" %>
<asp:Literal ID="litTitle" runat="server" />
<asp:Label ID="lbltitulo" runat="server" />
<asp:TextBox ID="txttitulo" runat="server" />
<asp:RequiredFieldValidator ID="obrtitulo" runat="server" ControlToValidate="txttitulo" />
<asp:Label ID="lblapelido" runat="server" />
<asp:TextBox ID="txtapelido" runat="server" />
<asp:RequiredFieldValidator ID="obrapelido" runat="server" ControlToValidate="txtapelido" />
<asp:RegularExpressionValidator ID="vlapelido" runat="server" ControlToValidate="txtapelido" ValidationExpression="[A-Za-z][A-Za-z0-9_]*" />
<asp:Button ID="btnok" runat="server" />
