<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.ConnOrigin" %>
<html>
<head runat="server"></head>
<script type="text/javascript" src="../../../WFResources/Themes/js/wf-admin.js"></script>
<form id="form1" runat="server">
<asp:Label ID="lblModuleName" runat="server" />
<asp:Label ID="lbldestino" runat="server" />
<asp:DropDownList ID="lstDestino" runat="server" />
<div id="msgDestino" runat="server"></div>
<asp:Button ID="btnok" runat="server" />
<input type="button" id="btncancel" runat="server" />
</form>
</html>
