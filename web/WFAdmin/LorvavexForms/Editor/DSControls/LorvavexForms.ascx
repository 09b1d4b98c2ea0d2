<%@ Control Language="C#" AutoEventWireup="false" Inherits="Lorvavex.Forms.UI.LorvavexForms" %>
<asp:Literal ID="lblTitle" runat="server" />
<asp:Label ID="lblDSName" runat="server" />
<asp:TextBox ID="txtDSName" runat="server" />
<asp:RegularExpressionValidator ID="vlAlias" runat="server" ControlToValidate="txtDSName" ValidationExpression=".*" />
<asp:Label ID="lblFormName" runat="server" />
<asp:DropDownList ID="ddlForms" runat="server" />
