<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.ValdaRex.UI.Login1" %>
<asp:Label ID="lbllogin" runat="server" />
<asp:Image ID="spacer1" runat="server" />
<asp:TextBox ID="signonlogin" runat="server" />
<asp:Label ID="lblsenha" runat="server" />
<asp:Image ID="spacer2" runat="server" />
<asp:TextBox ID="signonsenha" runat="server" TextMode="Password" />
<asp:Label ID="lblnsenha" runat="server" />
<asp:Image ID="spacer3" runat="server" />
<asp:TextBox ID="signonnsenha" runat="server" TextMode="Password" />
<asp:Label ID="lblconf" runat="server" />
<asp:Image ID="spacer4" runat="server" />
<asp:TextBox ID="signonconfsenha" runat="server" TextMode="Password" />
<asp:CheckBox ID="chklembrar" runat="server" />
<asp:Image ID="Spacer5" runat="server" />
<asp:Label ID="lbllembra" runat="server" />
<asp:RequiredFieldValidator ID="validauser" runat="server" ControlToValidate="signonlogin" />
<asp:RequiredFieldValidator ID="validasenha" runat="server" ControlToValidate="signonsenha" />
<asp:CompareValidator ID="validaconf" runat="server" ControlToValidate="signonconfsenha" ControlToCompare="signonnsenha" />
<asp:CompareValidator ID="validaconf2" runat="server" ControlToValidate="signonnsenha" ControlToCompare="signonconfsenha" />
<asp:Label ID="lblerro" runat="server" />
<asp:Button ID="btlogin" runat="server" />
<asp:Image ID="Image1" runat="server" />
<input id="btnCadastro" runat="server" type="button" />
