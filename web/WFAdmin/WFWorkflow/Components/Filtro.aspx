<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.Filtro" %>
<%@ Register Src="~/WFControls/WebControls/AccessList.ascx" TagPrefix="dwc" TagName="AccessList" %>
<%@ Register TagPrefix="uc" TagName="WFPagePicker" Src="~/WFControls/WFPagePicker.ascx" %>
<html>
<head runat="server"></head>
<script type="text/javascript" src="../../../WFResources/Themes/js/wf-admin.js"></script>
<form id="form1" runat="server">
<asp:ScriptManager runat="server" />
<asp:Label ID="lblModuleName" runat="server" />
<asp:Label ID="lblnome" runat="server" />
<asp:TextBox ID="txtnome" runat="server" />
<asp:RequiredFieldValidator ID="obrnome" runat="server" ControlToValidate="txtnome" />
<asp:Label ID="lblarea" runat="server" />
<uc:WFPagePicker ID="portalpicker" runat="server" ShowArea="true" AddSelect="true" />
<asp:Label ID="lblrole" runat="server" />
<dwc:AccessList ID="listaacesso" runat="server" />
<asp:Button ID="btnadd" runat="server" />
<asp:DataList ID="lstfiltros" runat="server"><ItemTemplate><asp:ImageButton ID="btndelete" runat="server" AlternateText="&#10005;" /> <asp:Label ID="lblitem" runat="server" /></ItemTemplate></asp:DataList>
<asp:Button ID="btnok" runat="server" />
<input type="button" id="btncancel" runat="server" />
</form>
</html>
