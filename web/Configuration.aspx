<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.ValdaRex.UI.Configuration2" %>
<!DOCTYPE html>
<html>
<head runat="server"><title>Configuração</title></head>
<body>
<form id="form1" runat="server">
<asp:ScriptManager ID="ScriptManager1" runat="server" />
<asp:Panel ID="pnlLogin" runat="server" DefaultButton="btnlogin">
  Senha de configuração:
  <asp:TextBox ID="txtconfigpwd" runat="server" TextMode="Password" />
  <asp:Button ID="btnlogin" runat="server" Text="Entrar" />
</asp:Panel>
<asp:Panel ID="pnlconfig" runat="server">
<asp:UpdatePanel ID="ContentPanel" runat="server"><ContentTemplate>
<table>
  <tr>
    <td valign="top">
      <table>
        <tr><td><asp:Button ID="btnlicense" runat="server" Text="Licença" OnClick="btnlicense_Click" /></td></tr>
        <tr><td><asp:Button ID="btnlicdet" runat="server" Text="Detalhes da licença" /></td></tr>
        <tr><td><asp:Button ID="btngrants" runat="server" Text="Permissões" /></td></tr>
        <tr><td><asp:Button ID="btndatabase" runat="server" Text="Acesso a dados" /></td></tr>
        <tr><td><asp:Button ID="btnconfig" runat="server" Text="Configurações" /></td></tr>
        <tr id="pnlsetup" runat="server"><td>
          <asp:Button ID="btnsetup" runat="server" Text="Setup" />
          <asp:Panel ID="pnlSetupType" runat="server">
            <asp:Button ID="btnEmpty" runat="server" Text="Vazio" />
            <asp:Button ID="btnBasic" runat="server" Text="Básico" />
            <asp:Button ID="btnContent" runat="server" Text="Demonstração" />
          </asp:Panel>
        </td></tr>
        <tr><td><asp:Button ID="btnmodules" runat="server" Text="Módulos" /></td></tr>
        <tr><td>
          <asp:Button ID="btnLanguage" runat="server" Text="Idioma" />
          <asp:Panel ID="pnlLanguage" runat="server">
            <asp:Button ID="bntPT" runat="server" Text="Português" />
            <asp:Button ID="btnEN" runat="server" Text="English" />
            <asp:Button ID="btnES" runat="server" Text="Español" />
          </asp:Panel>
        </td></tr>
        <asp:Repeater ID="repdynamic" runat="server">
          <ItemTemplate><tr><td><asp:Button ID="dynCommand" runat="server" /></td></tr></ItemTemplate>
        </asp:Repeater>
      </table>
    </td>
    <td valign="top"><asp:PlaceHolder ID="phcontent" runat="server" /></td>
  </tr>
</table>
<asp:UpdateProgress ID="UpdateProgress1" runat="server"><ProgressTemplate>Aguarde...</ProgressTemplate></asp:UpdateProgress>
</ContentTemplate></asp:UpdatePanel>
</asp:Panel>
</form>
</body>
</html>
