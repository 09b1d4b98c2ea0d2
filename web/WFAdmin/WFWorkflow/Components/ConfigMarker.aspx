<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.ConfigMarker" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<html>
<head runat="server"></head>
<script type="text/javascript" src="../../../WFResources/Themes/js/wf-admin.js"></script>
<form id="form1" runat="server">
<asp:Label ID="lblTitulo" runat="server" />
<asp:Panel ID="pnlList" runat="server">
<asp:Literal ID="ltHead" runat="server" />
<asp:Repeater ID="rptMarkers" runat="server">
<ItemTemplate><div><asp:Label ID="lblName" runat="server" /> <asp:LinkButton ID="btnEdit" runat="server" Text="&#9998;" /> <asp:LinkButton ID="btnDel" runat="server" Text="&#10005;" /></div></ItemTemplate>
</asp:Repeater>
</asp:Panel>
<asp:Panel ID="pnlItem" runat="server">
<asp:HiddenField ID="markerId" runat="server" />
<asp:Label ID="lblName" runat="server" />
<telerik:RadComboBox ID="ddlName" runat="server" EnableLoadOnDemand="true" AllowCustomText="true" OnItemsRequested="CarregaMarcadores" />
<asp:Label ID="lblValue" runat="server" />
<telerik:RadComboBox ID="ddlValue" runat="server" AllowCustomText="true" OnItemsRequested="CarregaValores" />
</asp:Panel>
<asp:Button ID="btnNew" runat="server" />
<asp:Button ID="btnAdd" runat="server" />
<asp:Button ID="btnCancel" runat="server" />
<input type="button" id="btnClose" runat="server" />
</form>
</html>
