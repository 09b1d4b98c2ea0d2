<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.SeldaNia.UI.GeraRelatorio" MasterPageFile="~/WFContent/Modules/ModuleConfig.Master" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<%@ Register TagPrefix="wfc" Namespace="DrataVia.ValdaRex.Controls.Content" Assembly="DrataVia.ValdaRex.Controls" %>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
<asp:ScriptManagerProxy runat="server"><Scripts><asp:ScriptReference Path="/WFResources/Themes/js/selbera-editor.js" /></Scripts></asp:ScriptManagerProxy>
<wf:ExtendedUpdatePanel ID="configpnl" runat="server"><ContentTemplate></ContentTemplate></wf:ExtendedUpdatePanel>
<wfc:EditorManager ID="EditorManager1" runat="server" />
<asp:ValidationSummary ID="summary" runat="server" />
<telerik:RadTabStrip ID="navegacao" runat="server" MultiPageID="radMultiPage" SelectedIndex="0"><Tabs><telerik:RadTab ID="tabconfig" runat="server" /><telerik:RadTab ID="tabfiltros" runat="server" /><telerik:RadTab ID="tabcampos" runat="server" /><telerik:RadTab ID="tabgraficos" runat="server" /></Tabs></telerik:RadTabStrip>
<p><asp:Label ID="lblErro" runat="server" Visible="false" /></p>
<asp:Panel ID="pnlError" runat="server" Visible="false"><p><asp:Label ID="lblError" runat="server" /></p><pre><asp:Label ID="lblErroDetalhes" runat="server" /></pre></asp:Panel>
<telerik:RadMultiPage ID="radMultiPage" runat="server" SelectedIndex="0">
<telerik:RadPageView ID="PageConfiguracoes" runat="server">
<asp:Panel ID="pnlConfiguracoes" runat="server">
<p><asp:Label ID="lblRelatorioEm" runat="server" /> <asp:RadioButton ID="rdbFormulario" runat="server" GroupName="tipo" Checked="true" AutoPostBack="true" /> <asp:RadioButton ID="rdbProcedure" runat="server" GroupName="tipo" AutoPostBack="true" /></p>
<asp:Panel ID="pnlFormulario" runat="server"><p><asp:Label ID="lblFormulario" runat="server" /> <asp:DropDownList ID="ddlForm" runat="server" OnSelectedIndexChanged="ddlForm_SelectedIndexChanged" /><asp:RequiredFieldValidator ID="rfvFormulario" runat="server" ControlToValidate="ddlForm" InitialValue="-1" Text="*" /></p></asp:Panel>
<asp:PlaceHolder ID="pnlProcedure" runat="server">
<p><asp:Label ID="lblConnection" runat="server" /> <asp:DropDownList ID="ddlConnection" runat="server" AutoPostBack="true" /></p>
<p><asp:Label ID="lblStoredProcedure" runat="server" /> <asp:DropDownList ID="ddlProcedure" runat="server" OnSelectedIndexChanged="ddlProcedure_SelectedIndexChanged" /></p>
</asp:PlaceHolder>
<asp:Panel ID="pnlOld" runat="server" Visible="false"><asp:TextBox ID="txtParametros" runat="server" /></asp:Panel>
<p><asp:Label ID="lbltituloreport" runat="server" /> <asp:TextBox ID="txttituloreport" runat="server" /></p>
<asp:Panel ID="pnlEdicao" runat="server">
<p><asp:Label ID="lblGrupos" runat="server" /></p><wf:AccessList ID="listaacesso" runat="server" />
<p><asp:Label ID="lblGruposExclusao" runat="server" /></p><wf:AccessList ID="ListaAcessoExclusao" runat="server" />
</asp:Panel>
</asp:Panel>
</telerik:RadPageView>
<telerik:RadPageView ID="PageFiltros" runat="server">
<asp:PlaceHolder ID="pnlFiltro" runat="server">
<p><asp:Label ID="lblPreFiltros" runat="server" /></p>
<p><asp:DropDownList ID="dplCampos" runat="server" />
<asp:DropDownList ID="dplOperador" runat="server"><asp:ListItem Text="=" /><asp:ListItem Text="&lt;&gt;" /><asp:ListItem Text="&gt;" /><asp:ListItem Text="&gt;=" /><asp:ListItem Text="&lt;" /><asp:ListItem Text="&lt;=" /></asp:DropDownList>
<asp:TextBox ID="txtComparador" runat="server" />
<asp:DropDownList ID="ddlTipoComparacao" runat="server"><asp:ListItem Value="T" /><asp:ListItem Value="N" /><asp:ListItem Value="D" /><asp:ListItem Value="M" /></asp:DropDownList>
<asp:Button ID="btnInserirFiltro" runat="server" CausesValidation="false" /> <asp:Label ID="lblComparador" runat="server" Visible="false" /></p>
<asp:DataGrid ID="dtgFiltros" runat="server" AutoGenerateColumns="false"><Columns>
<asp:BoundColumn DataField="FIL_C_CAM_C_ALIAS" />
<asp:BoundColumn DataField="FIL_C_OPERACAO" />
<asp:BoundColumn DataField="FIL_C_VALOR_COMPARACAO" />
<asp:TemplateColumn><ItemTemplate><asp:LinkButton ID="lnkExclui" runat="server" CommandName="Exclui" CommandArgument='<%# Eval("FIL_N_CODIGO") %>' Text="x" CausesValidation="false" /></ItemTemplate></asp:TemplateColumn>
</Columns></asp:DataGrid>
</asp:PlaceHolder>
<asp:Panel ID="pnlParametros" runat="server" Visible="false">
<asp:Panel ID="pnlParamErro" runat="server" Visible="false"><asp:Label ID="lblErrosParametros" runat="server" /></asp:Panel>
<asp:DataGrid ID="dtgParametros" runat="server" AutoGenerateColumns="false"><Columns>
<asp:BoundColumn DataField="Parametro" />
<asp:BoundColumn DataField="TipoParametro" />
<asp:BoundColumn DataField="ParametroDefault" />
<asp:TemplateColumn><ItemTemplate><asp:CheckBox ID="pchkFiltro" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn><ItemTemplate><asp:TextBox ID="ptxtTitulo" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn><ItemTemplate><asp:TextBox ID="ptxtValorDefault" runat="server" /><asp:CustomValidator ID="cvValidator" runat="server" Visible="false" /></ItemTemplate></asp:TemplateColumn>
</Columns></asp:DataGrid>
</asp:Panel>
</telerik:RadPageView>
<telerik:RadPageView ID="PageCampos" runat="server">
<asp:Panel ID="pnlCampos" runat="server">
<p><asp:Label ID="lblCampos" runat="server" /> <asp:Label ID="lblNomeFormulario" runat="server" /><asp:Label ID="lblrelatorioId" runat="server" Visible="false" /><asp:Label ID="lblTipoRelatorio" runat="server" Visible="false" /></p>
<asp:DataGrid ID="dtgCampos" runat="server" AutoGenerateColumns="false"><Columns>
<asp:TemplateColumn Visible="false" />
<asp:ButtonColumn CommandName="Sobe" Text="&#9650;" />
<asp:ButtonColumn CommandName="Desce" Text="&#9660;" />
<asp:BoundColumn DataField="Name" />
<asp:TemplateColumn><ItemTemplate><asp:CheckBox ID="chkMostra" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn><ItemTemplate><asp:TextBox ID="txtTitulo" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn><ItemTemplate><asp:DropDownList ID="dplGrupo" runat="server" DataSource='<%# PopulaComboGrupos() %>' DataTextField="Name" DataValueField="Id" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn><ItemTemplate><asp:TextBox ID="txtOrderBy" runat="server" Columns="3" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn><ItemTemplate><asp:TextBox ID="txtLargura" runat="server" Columns="3" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn><ItemTemplate><asp:CheckBox ID="chkRange" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn><ItemTemplate><asp:CheckBox ID="chkBusca" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn><ItemTemplate><asp:CheckBox ID="chkFiltro" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn />
<asp:TemplateColumn Visible="false" />
<asp:TemplateColumn Visible="false" />
</Columns></asp:DataGrid>
<p><asp:Label ID="lblNomedaProcedure" runat="server" /></p>
<asp:DataGrid ID="dtgProcedure" runat="server" AutoGenerateColumns="false" Visible="false"><Columns>
<asp:BoundColumn DataField="Nome" />
<asp:TemplateColumn><ItemTemplate><asp:CheckBox ID="pchkMostra" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn><ItemTemplate><asp:TextBox ID="ptxtTitulo" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn><ItemTemplate><asp:DropDownList ID="pdplGrupo" runat="server" DataSource='<%# PopulaComboGrupos() %>' DataTextField="Name" DataValueField="Id" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn><ItemTemplate><asp:TextBox ID="ptxtLargura" runat="server" Columns="3" /></ItemTemplate></asp:TemplateColumn>
</Columns></asp:DataGrid>
<p><asp:Label ID="lblNumLinhas" runat="server" /> <asp:TextBox ID="txtPaginacao" runat="server" Columns="3" /><asp:CompareValidator ID="cpvPginacao" runat="server" ControlToValidate="txtPaginacao" Operator="DataTypeCheck" Type="Integer" Text="*" /></p>
</asp:Panel>
</telerik:RadPageView>
<telerik:RadPageView ID="PageGraficos" runat="server">
<p><asp:CheckBox ID="chkExibeGraficos" runat="server" AutoPostBack="true" /></p>
<asp:Panel ID="pnlGraficos" runat="server" Visible="false">
<p><asp:Label ID="lblTitulo" runat="server" /> <asp:TextBox ID="txtTitulo" runat="server" /><asp:RequiredFieldValidator ID="rfvTitulo" runat="server" ControlToValidate="txtTitulo" Text="*" /></p>
<p><asp:Label ID="lblTipoGrafico" runat="server" /> <asp:DropDownList ID="ddlTipoGrafico" runat="server" AutoPostBack="true" OnSelectedIndexChanged="ddlTipo_SelectedIndexChanged" /></p>
<p><asp:Label ID="lblLargura" runat="server" /> <asp:TextBox ID="txtLargura" runat="server" /><asp:RequiredFieldValidator ID="rfvLargura" runat="server" ControlToValidate="txtLargura" Text="*" /></p>
<p><asp:Label ID="lblAltura" runat="server" /> <asp:TextBox ID="txtAltura" runat="server" /></p>
<p><asp:CheckBox ID="chkMostrarValores" runat="server" /></p>
<p><asp:Label ID="lblCampoNome" runat="server" /> <asp:DropDownList ID="ddlCampoNome" runat="server" /></p>
<p><asp:Label ID="lblCampoValor" runat="server" /> <asp:DropDownList ID="ddlCampoValor" runat="server" AutoPostBack="true" OnSelectedIndexChanged="ddlValue_SelectedIndexChanged" /></p>
<p><asp:Label ID="lblPosicaoLegenda" runat="server" /> <asp:DropDownList ID="ddlPosicaoLegenda" runat="server" /></p>
<asp:PlaceHolder ID="pnlFuncaoAgrupamento" runat="server" Visible="false"><p><asp:Label ID="lblFuncaoAgrupamento" runat="server" /> <asp:DropDownList ID="ddlFuncaoAgrupamento" runat="server" /></p></asp:PlaceHolder>
<asp:PlaceHolder ID="pnlCampoAgrupamento" runat="server"><p><asp:Label ID="lblCampoAgrupamento" runat="server" /> <asp:DropDownList ID="ddlCampoAgrupamento" runat="server" /></p></asp:PlaceHolder>
</asp:Panel>
</telerik:RadPageView>
</telerik:RadMultiPage>
<p><asp:Button ID="btnok" runat="server" /> <input id="btncancel" runat="server" type="button" onclick="CancelEdit();" /></p>
</asp:Content>
