<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.SelbeRa.UI.FormImport" %>
<%@ Register Src="~/WFControls/WFPagePicker.ascx" TagPrefix="uc" TagName="WFPagePicker" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<!DOCTYPE html>
<html>
<head runat="server"><title></title></head>
<body>
<form id="form1" runat="server" enctype="multipart/form-data">
<asp:ScriptManager runat="server"><Scripts><asp:ScriptReference Path="/WFResources/Themes/js/wf-admin.js" /></Scripts></asp:ScriptManager>
<asp:Panel ID="pnlselecao" runat="server">
<p><asp:Label ID="lbldestino" runat="server" /> <asp:Label ID="lblarea" runat="server" /></p>
<p><asp:Label ID="lblorigem" runat="server" /> <uc:WFPagePicker ID="areaorigem" runat="server" ShowArea="true" AddSelect="true" /> <asp:Button ID="btnBuscar" runat="server" CausesValidation="false" /></p>
<p><asp:Label ID="lblarquivos" runat="server" /> <asp:DropDownList ID="lstarquivos" runat="server" Visible="false" /></p>
<p><asp:Label ID="lblcarregue" runat="server" /> <asp:FileUpload ID="fupFormFile" runat="server" /></p>
<p><asp:Button ID="btnImportar" runat="server" CausesValidation="false" /> <input type="button" id="btncancelimp" runat="server" /></p>
</asp:Panel>
<asp:Panel ID="pnlUpdate" runat="server" Visible="false">
<p><asp:Label ID="lblupdate" runat="server" /></p>
<p><asp:Button ID="btnupdateOK" runat="server" CausesValidation="false" /> <asp:Button ID="btnupdateNOK" runat="server" CausesValidation="false" /></p>
</asp:Panel>
<asp:PlaceHolder ID="phDetails" runat="server" Visible="false">
<p><asp:Label ID="lblimpFileTitle" runat="server" /> <asp:Label ID="lblimpFileName" runat="server" /></p>
<p><asp:Label ID="lblOriNameTitle" runat="server" /> <asp:Label ID="lblOriName" runat="server" /></p>
<p><asp:Label ID="lblOriAliasTitle" runat="server" /> <asp:Label ID="lblOriAlias" runat="server" /></p>
</asp:PlaceHolder>
<asp:Panel ID="pnldetalhes" runat="server" Visible="false">
<table>
<tr id="configimport" runat="server" visible="false"><td><asp:Label ID="lblnome" runat="server" /></td><td><asp:TextBox ID="txtNome" runat="server" /><asp:RequiredFieldValidator ID="obrnome" runat="server" ControlToValidate="txtNome" /></td></tr>
<tr id="configimportapelido" runat="server"><td><asp:Label ID="lblApelido" runat="server" /></td><td><asp:TextBox ID="txtApelido" runat="server" /><asp:RequiredFieldValidator ID="obrapelido" runat="server" ControlToValidate="txtApelido" /><asp:RegularExpressionValidator ID="revApelido" runat="server" ControlToValidate="txtApelido" ValidationExpression="[A-Za-z][A-Za-z0-9_]*" /></td></tr>
<tr id="trmapeamento" runat="server" visible="false"><td colspan="2"><asp:Label ID="lblmapeamento" runat="server" />
<asp:Repeater ID="rptMapeamento" runat="server">
<ItemTemplate><div><input type="hidden" id="hidId" runat="server" /><asp:Label ID="lblFieldName" runat="server" /> <wf:AccessList ID="listaAcesso" runat="server" /></div></ItemTemplate>
</asp:Repeater></td></tr>
</table>
<p><asp:Button ID="btnok" runat="server" /> <input type="button" id="btncancel" runat="server" /></p>
</asp:Panel>
<asp:Panel ID="pnlFinalizar" runat="server" Visible="false">
<p><asp:Label ID="lblGerarFormulario" runat="server" /></p>
<p><asp:Button ID="btnGerar" runat="server" CausesValidation="false" /> <asp:Button ID="btnNGerar" runat="server" CausesValidation="false" /></p>
</asp:Panel>
</form>
</body>
</html>
