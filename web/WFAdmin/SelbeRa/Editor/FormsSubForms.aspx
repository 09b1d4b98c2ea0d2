<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.SelbeRa.UI.FormsSubForms" %>
<!DOCTYPE html>
<html>
<head runat="server"><title></title></head>
<body>
<form id="form1" runat="server">
<asp:ScriptManager runat="server"><Scripts><asp:ScriptReference Path="/WFResources/Themes/js/wf-admin.js" /></Scripts></asp:ScriptManager>
<p><asp:Label ID="lblFormSel" runat="server" /> <asp:DropDownList ID="ddlForm" runat="server" AutoPostBack="true" /></p>
<p><asp:Label ID="lblFields" runat="server" /></p>
<asp:DataGrid ID="dtgFormChild" runat="server" AutoGenerateColumns="false"><Columns>
<asp:TemplateColumn><HeaderTemplate><asp:Label ID="lblSelecao" runat="server" /></HeaderTemplate><ItemTemplate><asp:CheckBox ID="chkCheckField" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:BoundColumn DataField="Name" />
<asp:TemplateColumn><HeaderTemplate><asp:Label ID="lblApelido" runat="server" /></HeaderTemplate><ItemTemplate><asp:TextBox ID="txtFieldAlias" runat="server" /><asp:HiddenField ID="hidFieldFormat" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn><HeaderTemplate><asp:Label ID="lblToolTip" runat="server" /></HeaderTemplate><ItemTemplate><asp:TextBox ID="txtFieldTooltip" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn><HeaderTemplate><asp:Label ID="lblCount" runat="server" /></HeaderTemplate><ItemTemplate><asp:CheckBox ID="chkFieldCount" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn><HeaderTemplate><asp:Label ID="lblSum" runat="server" /></HeaderTemplate><ItemTemplate><asp:CheckBox ID="chkFieldSum" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn><HeaderTemplate><asp:Label ID="lblOrder" runat="server" /> / <asp:Label ID="lblSort" runat="server" /></HeaderTemplate><ItemTemplate><asp:TextBox ID="txtOrder" runat="server" Columns="3" /> <asp:TextBox ID="txtSort" runat="server" Columns="3" /></ItemTemplate></asp:TemplateColumn>
</Columns></asp:DataGrid>
<p><asp:Button ID="btnSalvar" runat="server" /> <asp:Button ID="btnCancela" runat="server" /></p>
</form>
</body>
</html>
