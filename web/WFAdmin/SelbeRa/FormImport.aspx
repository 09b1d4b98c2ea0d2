<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.SelbeRa.UI.FormImport" %>
<%@ Register Src="~/WFControls/WFPagePicker.ascx" TagPrefix="uc" TagName="WFPagePicker" %>
<!DOCTYPE html>
<html>
<head runat="server"><title></title></head>
<body>
<form id="form1" runat="server">
<asp:ScriptManager runat="server" />
<asp:Panel ID="pnlselecao" runat="server" />
<asp:Label ID="lbldestino" runat="server" />
<asp:Label ID="lblarea" runat="server" />
<asp:Label ID="lblarquivos" runat="server" />
<asp:Label ID="lblorigem" runat="server" />
<uc:WFPagePicker ID="areaorigem" runat="server" />
<asp:DropDownList ID="lstarquivos" runat="server" />
<asp:Button ID="btnBuscar" runat="server" />
<asp:Label ID="lblcarregue" runat="server" />
<asp:FileUpload ID="fupFormFile" runat="server" />
<asp:Button ID="btnImportar" runat="server" />
<input type="button" id="btncancelimp" runat="server" />
<asp:Panel ID="pnlUpdate" runat="server" />
<asp:Label ID="lblupdate" runat="server" />
<asp:Button ID="btnupdateOK" runat="server" />
<asp:Button ID="btnupdateNOK" runat="server" />
<asp:Panel ID="pnldetalhes" runat="server" />
<asp:PlaceHolder ID="phDetails" runat="server" />
<asp:Label ID="lblimpFileTitle" runat="server" />
<asp:Label ID="lblimpFileName" runat="server" />
<asp:Label ID="lblOriNameTitle" runat="server" />
<asp:Label ID="lblOriName" runat="server" />
<asp:Label ID="lblOriAliasTitle" runat="server" />
<asp:Label ID="lblOriAlias" runat="server" />
<table><tr id="configimport" runat="server"><td></td></tr></table>
<asp:Label ID="lblnome" runat="server" />
<asp:TextBox ID="txtNome" runat="server" />
<asp:RequiredFieldValidator ID="obrnome" runat="server" ControlToValidate="txtNome" />
<table><tr id="configimportapelido" runat="server"><td></td></tr></table>
<asp:Label ID="lblApelido" runat="server" />
<asp:TextBox ID="txtApelido" runat="server" />
<asp:RequiredFieldValidator ID="obrapelido" runat="server" ControlToValidate="txtApelido" />
<asp:RegularExpressionValidator ID="revApelido" runat="server" ControlToValidate="txtApelido" />
<table><tr id="trmapeamento" runat="server"><td></td></tr></table>
<asp:Label ID="lblmapeamento" runat="server" />
<asp:Repeater ID="rptMapeamento" runat="server" />
<asp:Button ID="btnok" runat="server" />
<input type="button" id="btncancel" runat="server" />
<asp:Panel ID="pnlFinalizar" runat="server" />
<asp:Label ID="lblGerarFormulario" runat="server" />
<asp:Button ID="btnGerar" runat="server" />
<asp:Button ID="btnNGerar" runat="server" />
</form>
</body>
</html>
