<%@ Control Language="C#" AutoEventWireup="false" Inherits="SELVILOR.Alvitix.UI.AlvitixSettings" %>
<asp:Literal ID="litTitle" runat="server" />
<asp:Label ID="lbltitulo" runat="server" />
<asp:TextBox ID="txttitulo" runat="server" />
<asp:RequiredFieldValidator ID="obrtitulo" runat="server" ControlToValidate="txttitulo" />
<asp:Label ID="lblapelido" runat="server" />
<asp:TextBox ID="txtapelido" runat="server" />
<asp:RequiredFieldValidator ID="obrapelido" runat="server" ControlToValidate="txtapelido" />
<asp:RegularExpressionValidator ID="vlapelido" runat="server" ControlToValidate="txtapelido" ValidationExpression="[A-Za-z][A-Za-z0-9_]*" />
<asp:PlaceHolder ID="phTemplateFile" runat="server"><asp:Label ID="lblTemplateFile" runat="server" /><asp:DropDownList ID="ddlTemplateFile" runat="server" /><asp:RequiredFieldValidator ID="reqTemplate" runat="server" ControlToValidate="ddlTemplateFile" /></asp:PlaceHolder>
<asp:CheckBox ID="chkCompatible" runat="server" />
<asp:Button ID="btnok" runat="server" />
