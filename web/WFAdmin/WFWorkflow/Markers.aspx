<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.Markers" %>
<html>
<head runat="server"></head>
<form id="form1" runat="server">
<asp:Label ID="lblmarkerstitle" runat="server" />
<asp:Label ID="lblmarkers" runat="server" />
<asp:Repeater ID="rptMarkers" runat="server" />
<asp:Button ID="btnsave" runat="server" />
</form>
</html>
