<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.Inicio" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<%@ Register TagPrefix="wfs" Namespace="DrataVia.WFWorkflow.Services.UI" Assembly="DrataVia.WFWorkflow.Services" %>
<html>
<head runat="server"></head>
<script type="text/javascript" src="../../../WFResources/Themes/js/wf-admin.js"></script>
<form id="form1" runat="server">
<asp:ScriptManager runat="server" />
<asp:Label ID="lblModuleName" runat="server" />
<telerik:RadTabStrip ID="tbConfig" runat="server" MultiPageID="configPages"><Tabs><telerik:RadTab /><telerik:RadTab /></Tabs></telerik:RadTabStrip>
<telerik:RadMultiPage ID="configPages" runat="server">
<telerik:RadPageView ID="Configuracoes" runat="server">
<asp:Label ID="lblrole" runat="server" />
<wf:AccessList ID="listaacesso" runat="server" />
<asp:CheckBox ID="chkautoexec" runat="server" />
<asp:CheckBox ID="chkhidden" runat="server" />
</telerik:RadPageView>
<telerik:RadPageView ID="configsla" runat="server">
<asp:Repeater ID="rptSLA" runat="server">
<HeaderTemplate><div><asp:Literal ID="lblSLA" runat="server" /> <asp:Literal ID="lblPrazo" runat="server" /> <asp:Literal ID="lblUnidade" runat="server" /></div></HeaderTemplate>
<ItemTemplate><div><asp:HiddenField ID="slaID" runat="server" /><div id="divCor" runat="server" style="display:inline-block;width:10px;height:10px"></div> <asp:Label ID="lblSLAName" runat="server" />
<wfs:LorvavexContextList ID="ddlSLA" runat="server" /> <asp:DropDownList ID="ddlType" runat="server" /></div></ItemTemplate>
</asp:Repeater>
</telerik:RadPageView>
</telerik:RadMultiPage>
<asp:Button ID="btnok" runat="server" />
<input type="button" id="btncancel" runat="server" />
</form>
</html>
