<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.ConfigMarker" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<html>
<head runat="server"></head>
<form id="form1" runat="server">
<asp:Label ID="lblTitulo" runat="server" />
<asp:Panel ID="pnlList" runat="server" />
<asp:Literal ID="ltHead" runat="server" />
<asp:Repeater ID="rptMarkers" runat="server" />
<asp:Panel ID="pnlItem" runat="server" />
<asp:HiddenField ID="markerId" runat="server" />
<asp:Label ID="lblName" runat="server" />
<telerik:RadComboBox ID="ddlName" runat="server" />
<asp:Label ID="lblValue" runat="server" />
<telerik:RadComboBox ID="ddlValue" runat="server" />
<asp:Button ID="btnNew" runat="server" />
<asp:Button ID="btnAdd" runat="server" />
<asp:Button ID="btnCancel" runat="server" />
<input type="button" id="btnClose" runat="server" />
</form>
</html>
