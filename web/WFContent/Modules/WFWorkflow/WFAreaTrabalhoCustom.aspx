<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.WFAreaTrabalhoCustom" %>
<html>
<head runat="server"></head>
<form id="form1" runat="server">
<asp:Label ID="lbltitle" runat="server" />
<asp:Label ID="lblselecione" runat="server" />
<asp:CheckBoxList ID="lstCampos" runat="server" />
<asp:Button ID="btnok" runat="server" />
<input type="button" id="btncancel" runat="server" />
</form>
</html>
