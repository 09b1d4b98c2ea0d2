<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.ProcessosFavoritos1" %>
<html>
<head id="Head1" runat="server"></head>
<form id="form1" runat="server">
<asp:Label ID="lbltitle" runat="server" />
<asp:Repeater ID="rptFavoritos" runat="server" />
<asp:Button ID="btnsalvar" runat="server" />
<input type="button" id="btncancel" runat="server" />
</form>
</html>
