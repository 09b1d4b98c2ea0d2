<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.SeldaNia.UI.GeraRelatorio" MasterPageFile="~/WFContent/Modules/ModuleConfig.Master" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<%@ Register TagPrefix="wfc" Namespace="DrataVia.ValdaRex.Controls.Content" Assembly="DrataVia.ValdaRex.Controls" %>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
<wf:ExtendedUpdatePanel ID="configpnl" runat="server"><ContentTemplate></ContentTemplate></wf:ExtendedUpdatePanel>
<wfc:EditorManager ID="EditorManager1" runat="server" />
<asp:ValidationSummary ID="summary" runat="server" />
<telerik:RadTabStrip ID="navegacao" runat="server"><Tabs><telerik:RadTab ID="tabconfig" runat="server" /><telerik:RadTab ID="tabfiltros" runat="server" /><telerik:RadTab ID="tabcampos" runat="server" /><telerik:RadTab ID="tabgraficos" runat="server" /></Tabs></telerik:RadTabStrip>
<telerik:RadMultiPage ID="radMultiPage" runat="server"><telerik:RadPageView ID="PageConfiguracoes" runat="server" /><telerik:RadPageView ID="PageFiltros" runat="server" /><telerik:RadPageView ID="PageCampos" runat="server" /><telerik:RadPageView ID="PageGraficos" runat="server" /></telerik:RadMultiPage>
<asp:Panel ID="pnlError" runat="server" />
<asp:Label ID="lblError" runat="server" />
<asp:Label ID="lblErroDetalhes" runat="server" />
<asp:Panel ID="pnlConfiguracoes" runat="server" />
<asp:Label ID="lblRelatorioEm" runat="server" />
<asp:RadioButton ID="rdbFormulario" runat="server" />
<asp:RadioButton ID="rdbProcedure" runat="server" />
<asp:Panel ID="pnlFormulario" runat="server" />
<asp:Label ID="lblFormulario" runat="server" />
<asp:DropDownList ID="ddlForm" runat="server" />
<asp:RequiredFieldValidator ID="rfvFormulario" runat="server" ControlToValidate="ddlForm" />
<asp:PlaceHolder ID="pnlProcedure" runat="server" />
<asp:Label ID="lblConnection" runat="server" />
<asp:DropDownList ID="ddlConnection" runat="server" />
<asp:Label ID="lblStoredProcedure" runat="server" />
<asp:DropDownList ID="ddlProcedure" runat="server" />
<asp:Panel ID="pnlOld" runat="server" />
<asp:TextBox ID="txtParametros" runat="server" />
<asp:Label ID="lbltituloreport" runat="server" />
<asp:TextBox ID="txttituloreport" runat="server" />
<asp:Panel ID="pnlEdicao" runat="server" />
<asp:Label ID="lblGrupos" runat="server" />
<wf:AccessList ID="listaacesso" runat="server" />
<asp:Label ID="lblGruposExclusao" runat="server" />
<wf:AccessList ID="ListaAcessoExclusao" runat="server" />
<asp:PlaceHolder ID="pnlFiltro" runat="server" />
<asp:Label ID="lblPreFiltros" runat="server" />
<asp:DropDownList ID="dplCampos" runat="server" />
<asp:DropDownList ID="dplOperador" runat="server" />
<asp:TextBox ID="txtComparador" runat="server" />
<asp:Label ID="lblComparador" runat="server" />
<asp:DropDownList ID="ddlTipoComparacao" runat="server" />
<asp:Button ID="btnInserirFiltro" runat="server" />
<asp:DataGrid ID="dtgFiltros" runat="server" />
<asp:Panel ID="pnlParametros" runat="server" />
<asp:Panel ID="pnlParamErro" runat="server" />
<asp:Label ID="lblErrosParametros" runat="server" />
<asp:DataGrid ID="dtgParametros" runat="server" />
<asp:Panel ID="pnlCampos" runat="server" />
<asp:Label ID="lblCampos" runat="server" />
<asp:Label ID="lblNomeFormulario" runat="server" />
<asp:Label ID="lblrelatorioId" runat="server" />
<asp:Label ID="lblTipoRelatorio" runat="server" />
<asp:DataGrid ID="dtgCampos" runat="server" />
<asp:Label ID="lblNomedaProcedure" runat="server" />
<asp:DataGrid ID="dtgProcedure" runat="server" />
<asp:Label ID="lblNumLinhas" runat="server" />
<asp:TextBox ID="txtPaginacao" runat="server" />
<asp:CompareValidator ID="cpvPginacao" runat="server" ControlToValidate="txtPaginacao" Operator="DataTypeCheck" Type="Integer" />
<asp:CheckBox ID="chkExibeGraficos" runat="server" />
<asp:Panel ID="pnlGraficos" runat="server" />
<asp:Label ID="lblTitulo" runat="server" />
<asp:TextBox ID="txtTitulo" runat="server" />
<asp:RequiredFieldValidator ID="rfvTitulo" runat="server" ControlToValidate="txtTitulo" />
<asp:Label ID="lblTipoGrafico" runat="server" />
<asp:DropDownList ID="ddlTipoGrafico" runat="server" />
<asp:Label ID="lblLargura" runat="server" />
<asp:TextBox ID="txtLargura" runat="server" />
<asp:RequiredFieldValidator ID="rfvLargura" runat="server" ControlToValidate="txtLargura" />
<asp:Label ID="lblAltura" runat="server" />
<asp:TextBox ID="txtAltura" runat="server" />
<asp:CheckBox ID="chkMostrarValores" runat="server" />
<asp:Label ID="lblCampoNome" runat="server" />
<asp:DropDownList ID="ddlCampoNome" runat="server" />
<asp:Label ID="lblCampoValor" runat="server" />
<asp:DropDownList ID="ddlCampoValor" runat="server" />
<asp:Label ID="lblPosicaoLegenda" runat="server" />
<asp:DropDownList ID="ddlPosicaoLegenda" runat="server" />
<asp:PlaceHolder ID="pnlFuncaoAgrupamento" runat="server" />
<asp:Label ID="lblFuncaoAgrupamento" runat="server" />
<asp:DropDownList ID="ddlFuncaoAgrupamento" runat="server" />
<asp:PlaceHolder ID="pnlCampoAgrupamento" runat="server" />
<asp:Label ID="lblCampoAgrupamento" runat="server" />
<asp:DropDownList ID="ddlCampoAgrupamento" runat="server" />
<asp:Label ID="lblErro" runat="server" />
<asp:Button ID="btnok" runat="server" />
<input id="btncancel" runat="server" type="button" />
</asp:Content>
