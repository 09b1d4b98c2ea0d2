<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.ValdaRex.UI.Configuration2" %>
<!DOCTYPE html>
<html>
<head runat="server"></head>
<body>
<form id="form1" runat="server">
<asp:ScriptManager ID="ScriptManager1" runat="server" />
<asp:Panel ID="pnlLogin" runat="server" />
<asp:TextBox ID="txtconfigpwd" runat="server" />
<asp:Button ID="btnlogin" runat="server" />
<asp:Panel ID="pnlconfig" runat="server" />
<asp:UpdatePanel ID="ContentPanel" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
<asp:Button ID="btnlicense" runat="server" />
<asp:Button ID="btnlicdet" runat="server" />
<asp:Button ID="btngrants" runat="server" />
<asp:Button ID="btndatabase" runat="server" />
<asp:Button ID="btnconfig" runat="server" />
<table><tr id="pnlsetup" runat="server"></tr></table>
<asp:Button ID="btnsetup" runat="server" />
<asp:Button ID="btnmodules" runat="server" />
<asp:Button ID="btnLanguage" runat="server" />
<asp:Repeater ID="repdynamic" runat="server" />
<asp:Panel ID="pnlSetupType" runat="server" />
<asp:Button ID="btnEmpty" runat="server" />
<asp:Button ID="btnBasic" runat="server" />
<asp:Button ID="btnContent" runat="server" />
<asp:Panel ID="pnlLanguage" runat="server" />
<asp:Button ID="bntPT" runat="server" />
<asp:Button ID="btnEN" runat="server" />
<asp:Button ID="btnES" runat="server" />
<asp:PlaceHolder ID="phcontent" runat="server" />
<asp:UpdateProgress ID="UpdateProgress1" runat="server"><ProgressTemplate></ProgressTemplate></asp:UpdateProgress>
</form>
</body>
</html>
