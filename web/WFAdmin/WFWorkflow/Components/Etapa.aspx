<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.Etapa" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<html>
<head runat="server"></head>
<form id="form1" runat="server">
<asp:ScriptManager runat="server" />
<asp:Literal ID="lblModuleName" runat="server" />
<telerik:RadTabStrip ID="tbConfig" runat="server" />
<asp:Label ID="lblNome" runat="server" />
<asp:TextBox ID="txtNome" runat="server" />
<asp:RequiredFieldValidator ID="obrNome" runat="server" ControlToValidate="txtNome" />
<asp:CheckBox ID="chketapas" runat="server" />
<asp:Label ID="lblAccessList" runat="server" />
<asp:UpdatePanel ID="pnlacesso" runat="server" />
<asp:PlaceHolder ID="Acesso" runat="server" />
<wf:AccessList ID="listaacesso" runat="server" />
<asp:PlaceHolder ID="Etapas" runat="server" />
<asp:DropDownList ID="lstetapa" runat="server" />
<asp:Label ID="lblUsuGestor" runat="server" />
<wf:AccessList ID="aclGestores" runat="server" />
<asp:PlaceHolder ID="tipoMensagem" runat="server" />
<asp:Label ID="lblTipoMensagem" runat="server" />
<asp:DropDownList ID="ddlTipoMensagem" runat="server" />
<asp:PlaceHolder ID="phConfigMensagem" runat="server" />
<asp:Repeater ID="rptSLA" runat="server" />
<asp:Label ID="lblAlias" runat="server" />
<asp:TextBox ID="txtAlias" runat="server" />
<asp:CheckBox ID="chkautoexec" runat="server" />
<asp:CheckBox ID="chkContinuous" runat="server" />
<asp:CheckBox ID="chkAutoDetach" runat="server" />
<asp:CheckBox ID="chkVinculada" runat="server" />
<asp:CheckBox ID="chkVinculadaG" runat="server" />
<asp:CheckBox ID="chkAtribuicao" runat="server" />
<asp:CheckBox ID="chkattribreq" runat="server" />
<asp:UpdatePanel ID="pnldelega" runat="server" />
<asp:CheckBox ID="chkdelegate" runat="server" />
<asp:PlaceHolder ID="delegar" runat="server" />
<asp:Label ID="lblgrupodelega" runat="server" />
<wf:RolePicker ID="myRolePicker" runat="server" />
<asp:UpdatePanel ID="pnkDelHistory" runat="server" />
<asp:CheckBox ID="chkdelAttachments" runat="server" />
<asp:CheckBox ID="chkDelHistory" runat="server" />
<asp:Label ID="lblsegsex" runat="server" />
<asp:TextBox ID="txtsegsexini" runat="server" />
<asp:Label ID="lbla1" runat="server" />
<asp:TextBox ID="txtsegsexfim" runat="server" />
<asp:RegularExpressionValidator ID="vlsegsexini" runat="server" Visible="false" />
<asp:RegularExpressionValidator ID="vlsegsexfim" runat="server" Visible="false" />
<asp:Label ID="lblsabado" runat="server" />
<asp:TextBox ID="txtsabadoini" runat="server" />
<asp:Label ID="lbla2" runat="server" />
<asp:TextBox ID="txtsabadofim" runat="server" />
<asp:RegularExpressionValidator ID="vlsabadoini" runat="server" Visible="false" />
<asp:RegularExpressionValidator ID="vlsabadofim" runat="server" Visible="false" />
<asp:Label ID="lbldomingo" runat="server" />
<asp:TextBox ID="txtdomingoini" runat="server" />
<asp:Label ID="lbla3" runat="server" />
<asp:TextBox ID="txtdomingofim" runat="server" />
<asp:RegularExpressionValidator ID="vldomingoini" runat="server" ControlToValidate="txtdomingoini" />
<asp:RegularExpressionValidator ID="vldomingofim" runat="server" ControlToValidate="txtdomingofim" />
<asp:Button ID="btnok" runat="server" />
<input type="button" id="btncancel" runat="server" />
<telerik:RadMultiPage ID="configPages" runat="server"><telerik:RadPageView ID="Configuracoes" runat="server" /><telerik:RadPageView ID="Mensagem" runat="server" /><telerik:RadPageView ID="configsla" runat="server" /><telerik:RadPageView ID="Avancadas" runat="server" /><telerik:RadPageView ID="Jornada" runat="server" /></telerik:RadMultiPage>
</form>
</html>
