<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.ItemSLA" %>
<%@ Register TagPrefix="wfs" Namespace="DrataVia.WFWorkflow.Services.UI" Assembly="DrataVia.WFWorkflow.Services" %>
<html>
<head runat="server"></head>
<script type="text/javascript" src="../../../WFResources/Themes/js/wf-admin.js"></script>
<form id="form1" runat="server">
<asp:ScriptManager runat="server" />
<asp:Label ID="lblModuleName" runat="server" />
<asp:UpdatePanel ID="pnlConfig" runat="server"><ContentTemplate>
<asp:Label ID="lblnome" runat="server" AssociatedControlID="txtnome" />
<asp:TextBox ID="txtnome" runat="server" />
<asp:Label ID="lblType" runat="server" />
<asp:RadioButtonList ID="selType" runat="server" AutoPostBack="true" />
<div id="selSteps" runat="server">
<asp:Label ID="lblStepName" runat="server" AssociatedControlID="ddlStep" />
<asp:DropDownList ID="ddlStep" runat="server" />
</div>
<asp:Repeater ID="rptSLA" runat="server">
<ItemTemplate><div><asp:HiddenField ID="slaID" runat="server" /><div id="divCor" runat="server" style="display:inline-block;width:10px;height:10px"></div> <asp:Label ID="lblSLAName" runat="server" />
<wfs:LorvavexContextList ID="ddlSLA" runat="server" /> <asp:DropDownList ID="ddlType" runat="server" /></div></ItemTemplate>
</asp:Repeater>
</ContentTemplate></asp:UpdatePanel>
<asp:Button ID="btnok" runat="server" />
<input type="button" id="btncancel" runat="server" />
</form>
</html>
