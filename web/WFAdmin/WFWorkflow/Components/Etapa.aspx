<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.Etapa" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<%@ Register TagPrefix="wfs" Namespace="DrataVia.WFWorkflow.Services.UI" Assembly="DrataVia.WFWorkflow.Services" %>
<html>
<head runat="server"></head>
<script type="text/javascript" src="../../../WFResources/Themes/js/wf-admin.js"></script>
<form id="form1" runat="server">
<asp:ScriptManager runat="server" />
<asp:Literal ID="lblModuleName" runat="server" />
<telerik:RadTabStrip ID="tbConfig" runat="server" MultiPageID="configPages"><Tabs><telerik:RadTab /><telerik:RadTab /><telerik:RadTab /><telerik:RadTab /><telerik:RadTab /></Tabs></telerik:RadTabStrip>
<telerik:RadMultiPage ID="configPages" runat="server">
<telerik:RadPageView ID="Configuracoes" runat="server">
<asp:Label ID="lblNome" runat="server" AssociatedControlID="txtNome" />
<asp:TextBox ID="txtNome" runat="server" />
<asp:RequiredFieldValidator ID="obrNome" runat="server" ControlToValidate="txtNome" />
<asp:UpdatePanel ID="pnlacesso" runat="server"><ContentTemplate>
<asp:CheckBox ID="chketapas" runat="server" AutoPostBack="true" />
<asp:Label ID="lblAccessList" runat="server" />
<asp:PlaceHolder ID="Acesso" runat="server">
<wf:AccessList ID="listaacesso" runat="server" />
</asp:PlaceHolder>
<asp:PlaceHolder ID="Etapas" runat="server">
<asp:DropDownList ID="lstetapa" runat="server" />
</asp:PlaceHolder>
</ContentTemplate></asp:UpdatePanel>
<asp:Label ID="lblUsuGestor" runat="server" />
<wf:AccessList ID="aclGestores" runat="server" />
</telerik:RadPageView>
<telerik:RadPageView ID="Mensagem" runat="server">
<asp:PlaceHolder ID="tipoMensagem" runat="server">
<asp:Label ID="lblTipoMensagem" runat="server" AssociatedControlID="ddlTipoMensagem" />
<asp:DropDownList ID="ddlTipoMensagem" runat="server" AutoPostBack="true" />
</asp:PlaceHolder>
<asp:PlaceHolder ID="phConfigMensagem" runat="server" />
</telerik:RadPageView>
<telerik:RadPageView ID="configsla" runat="server">
<asp:Repeater ID="rptSLA" runat="server">
<HeaderTemplate><div><asp:Literal ID="lblSLA" runat="server" /> <asp:Literal ID="lblPrazo" runat="server" /> <asp:Literal ID="lblUnidade" runat="server" /></div></HeaderTemplate>
<ItemTemplate><div><asp:HiddenField ID="slaID" runat="server" /><div id="divCor" runat="server" style="display:inline-block;width:10px;height:10px"></div> <asp:Label ID="lblSLAName" runat="server" />
<wfs:LorvavexContextList ID="ddlSLA" runat="server" /> <asp:DropDownList ID="ddlType" runat="server" /></div></ItemTemplate>
</asp:Repeater>
</telerik:RadPageView>
<telerik:RadPageView ID="Avancadas" runat="server">
<asp:Label ID="lblAlias" runat="server" AssociatedControlID="txtAlias" />
<asp:TextBox ID="txtAlias" runat="server" />
<asp:CheckBox ID="chkautoexec" runat="server" />
<asp:CheckBox ID="chkContinuous" runat="server" />
<asp:CheckBox ID="chkAutoDetach" runat="server" />
<asp:CheckBox ID="chkVinculada" runat="server" />
<asp:CheckBox ID="chkVinculadaG" runat="server" />
<asp:CheckBox ID="chkAtribuicao" runat="server" />
<asp:CheckBox ID="chkattribreq" runat="server" />
<asp:UpdatePanel ID="pnldelega" runat="server"><ContentTemplate>
<asp:CheckBox ID="chkdelegate" runat="server" AutoPostBack="true" />
<asp:PlaceHolder ID="delegar" runat="server">
<asp:Label ID="lblgrupodelega" runat="server" />
<wf:RolePicker ID="myRolePicker" runat="server" />
</asp:PlaceHolder>
</ContentTemplate></asp:UpdatePanel>
<asp:UpdatePanel ID="pnkDelHistory" runat="server"><ContentTemplate>
<asp:CheckBox ID="chkdelAttachments" runat="server" />
<asp:CheckBox ID="chkDelHistory" runat="server" />
</ContentTemplate></asp:UpdatePanel>
</telerik:RadPageView>
<telerik:RadPageView ID="Jornada" runat="server">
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
<asp:RegularExpressionValidator ID="vldomingoini" runat="server" ControlToValidate="txtdomingoini" ValidationExpression="([01]?\d|2[0-3]):[0-5]\d" />
<asp:RegularExpressionValidator ID="vldomingofim" runat="server" ControlToValidate="txtdomingofim" ValidationExpression="([01]?\d|2[0-3]):[0-5]\d" />
</telerik:RadPageView>
</telerik:RadMultiPage>
<asp:Button ID="btnok" runat="server" />
<input type="button" id="btncancel" runat="server" />
</form>
</html>
