<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.PrazoConfig" %>
<%@ Register TagPrefix="wfs" Namespace="DrataVia.WFWorkflow.Services.UI" Assembly="DrataVia.WFWorkflow.Services" %>
<html>
<head runat="server"></head>
<script type="text/javascript" src="../../../WFResources/Themes/js/wf-admin.js"></script>
<form id="form1" runat="server">
<asp:Label ID="lbltitle" runat="server" />
<asp:Label ID="lblnome" runat="server" />
<asp:TextBox ID="txtnome" runat="server" />
<asp:RequiredFieldValidator ID="obrnome" runat="server" ControlToValidate="txtnome" />
<asp:Label ID="lblprioridade" runat="server" />
<asp:DropDownList ID="lstprioridades" runat="server" />
<asp:Label ID="lblprazo" runat="server" />
<asp:DropDownList ID="ddlType" runat="server" />
<wfs:LorvavexContextList ID="ddlPrazo" runat="server" />
<div id="pnlIntervalo" runat="server"></div>
<asp:Label ID="lblIntervalo" runat="server" />
<asp:TextBox ID="txtIntervalo" runat="server" />
<asp:CheckBox ID="chkloop" runat="server" />
<asp:Button ID="btnok" runat="server" />
<input type="button" id="btncancel" runat="server" />
</form>
</html>
