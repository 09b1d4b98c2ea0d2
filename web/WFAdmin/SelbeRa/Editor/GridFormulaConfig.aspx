<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.SelbeRa.UI.GridFormulaConfig" %>
<!DOCTYPE html>
<html>
<head runat="server"><title></title></head>
<body>
<form id="form1" runat="server">
<asp:ScriptManager runat="server"><Scripts><asp:ScriptReference Path="/WFResources/Themes/js/wf-admin.js" /></Scripts></asp:ScriptManager>
<h3><asp:Literal ID="litTitle" runat="server" /></h3>
<p><asp:Literal ID="litDesc1" runat="server" /></p>
<p><asp:TextBox ID="txtFormula" runat="server" TextMode="MultiLine" /> <asp:Label ID="lblValidation" runat="server" /></p>
<p><asp:Literal ID="litDesc2" runat="server" /></p>
<p><asp:Literal ID="litDesc3" runat="server" /></p>
<ul><li>+ <asp:Literal ID="litAdd" runat="server" /></li><li>- <asp:Literal ID="litSub" runat="server" /></li><li>* <asp:Literal ID="litMult" runat="server" /></li><li>/ <asp:Literal ID="litDiv" runat="server" /></li><li>% <asp:Literal ID="litMod" runat="server" /></li><li>( ) <asp:Literal ID="litGrp" runat="server" /></li></ul>
<asp:Repeater ID="rptFields" runat="server">
<HeaderTemplate><ul></HeaderTemplate>
<ItemTemplate><li><%# Container.DataItem %></li></ItemTemplate>
<FooterTemplate></ul></FooterTemplate>
</asp:Repeater>
<p><asp:Button ID="btnSave" runat="server" /> <asp:Button ID="btnCancel" runat="server" OnClientClick="CancelEdit(); return false;" /></p>
</form>
</body>
</html>
