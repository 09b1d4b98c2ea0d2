<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.WFAreaTrabalho" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<%@ Register TagPrefix="wfs" Namespace="DrataVia.WFWorkflow.Services.UI" Assembly="DrataVia.WFWorkflow.Services" %>
<%@ Register TagPrefix="uc" TagName="LorvavexLoader" Src="~/WFContent/Modules/WFWorkflow/LorvavexLoader.ascx" %>
<asp:Panel ID="pnlBusca" runat="server">
<asp:Panel ID="pnlBuscaSimples" runat="server">
<asp:TextBox ID="txtBusca" runat="server" />
<asp:Button ID="btnBusca" runat="server" Text="OK" OnClick="CarregaLista" />
<asp:PlaceHolder ID="lnkAvancada" runat="server"><a href="#" onclick="var p = document.getElementById('<%= pnlBuscaAvancada.ClientID %>'); p.style.display = p.style.display == 'block' ? 'none' : 'block'; return false;"><asp:Literal ID="lblLinkAvancada" runat="server" /></a></asp:PlaceHolder>
<div id="finished1" runat="server"><asp:CheckBox ID="chkfinished" runat="server" /></div>
<asp:HyperLink ID="lnkCustomizar" runat="server" />
<asp:LinkButton ID="lnkRefresh" runat="server" />
</asp:Panel>
<asp:Panel ID="pnlBuscaAvancada" runat="server" CssClass="wabusca-avancada" style="display:none">
<asp:Label ID="lblAvancada" runat="server" />
<asp:UpdatePanel ID="pnlProcessos" runat="server"><ContentTemplate>
<div id="flProcesso" runat="server"><asp:Label ID="lblprocesso" runat="server" /><wfs:MyList ID="lstprocesso" runat="server" AutoPostBack="true" /></div>
<div id="flEtapa" runat="server"><asp:Label ID="lbletapa" runat="server" /><wfs:MyList ID="lstetapa" runat="server" /></div>
</ContentTemplate></asp:UpdatePanel>
<div id="flData" runat="server"><asp:Label ID="lblcriacao" runat="server" /><wf:DatePicker ID="datefrom" runat="server" /><asp:Label ID="lblto" runat="server" /><wf:DatePicker ID="dateto" runat="server" /></div>
<div id="flSolicitante" runat="server"><asp:Label ID="lblsolic" runat="server" /><wf:UserPicker ID="UserPicker" runat="server" /></div>
<div id="flItemId" runat="server"><asp:Label ID="lblitemid" runat="server" /><asp:TextBox ID="txtitemid" runat="server" /></div>
<div id="flItemName" runat="server"><asp:Label ID="lblitemname" runat="server" /><asp:TextBox ID="txtitemname" runat="server" /></div>
<div id="flItemParam1" runat="server"><asp:Label ID="lblParam1" runat="server" /><asp:TextBox ID="txtParam1" runat="server" /></div>
<div id="flItemParam2" runat="server"><asp:Label ID="lblParam2" runat="server" /><asp:TextBox ID="txtParam2" runat="server" /></div>
<div id="flItemParam3" runat="server"><asp:Label ID="lblParam3" runat="server" /><asp:TextBox ID="txtParam3" runat="server" /></div>
<div id="flItemParam4" runat="server"><asp:Label ID="lblParam4" runat="server" /><asp:TextBox ID="txtParam4" runat="server" /></div>
<div id="flItemParam5" runat="server"><asp:Label ID="lblParam5" runat="server" /><asp:TextBox ID="txtParam5" runat="server" /></div>
<div id="flItemParam6" runat="server"><asp:Label ID="lblParam6" runat="server" /><asp:TextBox ID="txtParam6" runat="server" /></div>
<div id="flItemParam7" runat="server"><asp:Label ID="lblParam7" runat="server" /><asp:TextBox ID="txtParam7" runat="server" /></div>
<div id="flItemParam8" runat="server"><asp:Label ID="lblParam8" runat="server" /><asp:TextBox ID="txtParam8" runat="server" /></div>
<div id="flItemParam9" runat="server"><asp:Label ID="lblParam9" runat="server" /><asp:TextBox ID="txtParam9" runat="server" /></div>
<div id="flItemParam10" runat="server"><asp:Label ID="lblParam10" runat="server" /><asp:TextBox ID="txtParam10" runat="server" /></div>
<div id="flConteudo" runat="server"><asp:Label ID="lblConteudo" runat="server" /><asp:TextBox ID="txtBusca2" runat="server" /></div>
<div id="flFinished2" runat="server"><div id="finished2" runat="server"><asp:CheckBox ID="chkFinished2" runat="server" /></div></div>
<asp:Button ID="btnBuscaAdv" runat="server" OnClick="CarregaLista" />
</asp:Panel>
</asp:Panel>
<asp:UpdatePanel ID="pnlAreaTrabalho" runat="server"><ContentTemplate>
<asp:Timer ID="contentTimer" runat="server" Enabled="false" />
<asp:Panel ID="pnlListType" runat="server">
<div id="inboxTile" runat="server"><asp:LinkButton ID="lnkInbox" runat="server" OnClick="listType_Click"><asp:Label ID="lblInbox" runat="server" /> <asp:Label ID="inboxWM" runat="server" /> <asp:Label ID="lblInboxCount" runat="server" /></asp:LinkButton></div>
<div id="myItemsTile" runat="server"><asp:LinkButton ID="lnkMyItems" runat="server" OnClick="listType_Click"><asp:Label ID="lblMyItems" runat="server" /> <asp:Label ID="myItemsWM" runat="server" /> <asp:Label ID="lblMyItemsCount" runat="server" /></asp:LinkButton></div>
<div id="outlookTile" runat="server"><asp:LinkButton ID="lnkOutlook" runat="server" OnClick="listType_Click"><asp:Label ID="lblOutlook" runat="server" /> <asp:Label ID="outlookWM" runat="server" /> <asp:Label ID="lblOutlookCount" runat="server" /></asp:LinkButton></div>
</asp:Panel>
<asp:Repeater ID="rptProcessos" runat="server"><HeaderTemplate><div class="watiles"><h4><asp:Literal ID="rptprocessosfathername" runat="server" /></h4></HeaderTemplate><FooterTemplate></div></FooterTemplate><ItemTemplate><ul id="itemTile" runat="server"><li><asp:LinkButton ID="lnkProcesso" runat="server" OnClick="listType_Click"><asp:Label ID="lblitemname" runat="server" /> <asp:Label ID="lblItemCount" runat="server" /> <asp:Label ID="lblWatermark" runat="server" /></asp:LinkButton></li></ul></ItemTemplate></asp:Repeater>
<asp:Repeater ID="rptSLAProc" runat="server"><ItemTemplate><ul id="itemTile" runat="server"><li><asp:LinkButton ID="lnkSLAProcesso" runat="server" OnClick="listType_Click"><asp:Label ID="lblitemname" runat="server" /> <asp:Label ID="lblItemCount" runat="server" /> <asp:Label ID="lblWatermark" runat="server" /></asp:LinkButton></li></ul></ItemTemplate></asp:Repeater>
<asp:Repeater ID="rptSLAStep" runat="server"><ItemTemplate><ul id="itemTile" runat="server"><li><asp:LinkButton ID="lnkSLAEtapa" runat="server" OnClick="listType_Click"><asp:Label ID="lblitemname" runat="server" /> <asp:Label ID="lblItemCount" runat="server" /> <asp:Label ID="lblWatermark" runat="server" /></asp:LinkButton></li></ul></ItemTemplate></asp:Repeater>
<asp:Repeater ID="rptFields" runat="server"><HeaderTemplate><div class="watiles"><h4><asp:Literal ID="rptfieldsfathername" runat="server" /></h4></HeaderTemplate><FooterTemplate></div></FooterTemplate><ItemTemplate><ul id="itemTile" runat="server"><li><asp:LinkButton ID="lnkField" runat="server" OnClick="listType_Click"><asp:Label ID="lblitemname" runat="server" /> <asp:Label ID="lblItemCount" runat="server" /> <asp:Label ID="lblWatermark" runat="server" /></asp:LinkButton></li></ul></ItemTemplate></asp:Repeater>
<asp:Repeater ID="rptMarker" runat="server"><HeaderTemplate><div class="watiles"><h4><asp:Literal ID="rptmarkerfathername" runat="server" /></h4></HeaderTemplate><FooterTemplate></div></FooterTemplate><ItemTemplate><ul id="itemTile" runat="server"><li><asp:LinkButton ID="lnkMarker" runat="server" OnClick="listType_Click"><asp:Label ID="lblitemname" runat="server" /> <asp:Label ID="lblItemCount" runat="server" /> <asp:Label ID="lblWatermark" runat="server" /></asp:LinkButton></li></ul></ItemTemplate></asp:Repeater>
<wf:LorvavexGrid ID="grdListagem" runat="server" AutoGenerateColumns="false" AllowMultiRowSelection="true"><MasterTableView><Columns>
<telerik:GridTemplateColumn UniqueName="SELECAO"><ItemTemplate><asp:CheckBox ID="chkSelect" runat="server" /></ItemTemplate></telerik:GridTemplateColumn>
<telerik:GridBoundColumn UniqueName="ITEMID" DataField="ItemId" Visible="false" />
<telerik:GridTemplateColumn UniqueName="NOMEITEM" Visible="false"><ItemTemplate><asp:HyperLink ID="itemLink" runat="server" /><asp:HiddenField ID="hiddenitemid" runat="server" /><asp:HiddenField ID="hidItemProcessId" runat="server" /></ItemTemplate></telerik:GridTemplateColumn>
<telerik:GridBoundColumn UniqueName="PROCESSO" DataField="NomeProcesso" Visible="false" />
<telerik:GridBoundColumn UniqueName="ETAPA" DataField="NomeEtapa" Visible="false" />
<telerik:GridBoundColumn UniqueName="MACROETAPA" DataField="MacroEtapa" Visible="false" />
<telerik:GridBoundColumn UniqueName="STATUS" DataField="ItemStatus" Visible="false" />
<telerik:GridBoundColumn UniqueName="INICIO" DataField="StartDate" Visible="false" />
<telerik:GridBoundColumn UniqueName="GERADOR" DataField="Gerador" Visible="false" />
<telerik:GridBoundColumn UniqueName="INICIOETAPA" DataField="StepStart" Visible="false" />
<telerik:GridTemplateColumn UniqueName="PRIORIDADE" Visible="false"><ItemTemplate><asp:Label ID="lblPrioridade" runat="server" /><asp:DropDownList ID="ddlPrioridade" runat="server" AutoPostBack="true" OnSelectedIndexChanged="ddlPrioridade_Changed" /></ItemTemplate></telerik:GridTemplateColumn>
<telerik:GridBoundColumn UniqueName="ITEMORIGEM" DataField="ItemOrigem" Visible="false" />
<telerik:GridBoundColumn UniqueName="GESTORESETAPA" DataField="GestoresEtapa" Visible="false" />
<telerik:GridBoundColumn UniqueName="GESTORESPROCESSO" DataField="GestoresProcesso" Visible="false" />
<telerik:GridTemplateColumn UniqueName="USUARIOVINCULADO" Visible="false"><ItemTemplate><asp:Label ID="lblResponsavel" runat="server" /></ItemTemplate></telerik:GridTemplateColumn>
<telerik:GridTemplateColumn UniqueName="SLAETAPA" Visible="false"><ItemTemplate><asp:Panel ID="pnlSLAEtapa" runat="server"><asp:Label ID="lblNomeSLAEtapa" runat="server" /></asp:Panel></ItemTemplate></telerik:GridTemplateColumn>
<telerik:GridBoundColumn UniqueName="DEADLINEETAPA" DataField="DeadlineEtapa" Visible="false" />
<telerik:GridTemplateColumn UniqueName="SLAPROCESSO" Visible="false"><ItemTemplate><asp:Panel ID="pnlSLAProcesso" runat="server"><asp:Label ID="lblNomeSLAProc" runat="server" /></asp:Panel></ItemTemplate></telerik:GridTemplateColumn>
<telerik:GridBoundColumn UniqueName="DEADLINEPROCESSO" DataField="DeadlineProcesso" Visible="false" />
<telerik:GridBoundColumn UniqueName="ITEMPARAM1" DataField="Param1" Visible="false" />
<telerik:GridBoundColumn UniqueName="ITEMPARAM2" DataField="Param2" Visible="false" />
<telerik:GridBoundColumn UniqueName="ITEMPARAM3" DataField="Param3" Visible="false" />
<telerik:GridBoundColumn UniqueName="ITEMPARAM4" DataField="Param4" Visible="false" />
<telerik:GridBoundColumn UniqueName="ITEMPARAM5" DataField="Param5" Visible="false" />
<telerik:GridBoundColumn UniqueName="ITEMPARAM6" DataField="Param6" Visible="false" />
<telerik:GridBoundColumn UniqueName="ITEMPARAM7" DataField="Param7" Visible="false" />
<telerik:GridBoundColumn UniqueName="ITEMPARAM8" DataField="Param8" Visible="false" />
<telerik:GridBoundColumn UniqueName="ITEMPARAM9" DataField="Param9" Visible="false" />
<telerik:GridBoundColumn UniqueName="ITEMPARAM10" DataField="Param10" Visible="false" />
<telerik:GridTemplateColumn UniqueName="LINKANEXOS" Visible="false"><ItemTemplate><asp:ImageButton ID="btnAttachments" runat="server" AlternateText="Attachments" OnClientClick="return false;" /></ItemTemplate></telerik:GridTemplateColumn>
<telerik:GridTemplateColumn UniqueName="LINKHISTORICO" Visible="false"><ItemTemplate><asp:ImageButton ID="btnHistory" runat="server" AlternateText="History" OnClientClick="return false;" /></ItemTemplate></telerik:GridTemplateColumn>
<telerik:GridTemplateColumn UniqueName="LINKPACOTE"><ItemTemplate><asp:HyperLink ID="lnkPackage" runat="server" Text="Package" /></ItemTemplate></telerik:GridTemplateColumn>
<telerik:GridTemplateColumn UniqueName="ITEMCHILDREN" Visible="false"><ItemTemplate><asp:ImageButton ID="btnchild" runat="server" AlternateText="+" /></ItemTemplate></telerik:GridTemplateColumn>
<telerik:GridTemplateColumn UniqueName="DECISOES" Visible="false"><ItemTemplate><asp:DropDownList ID="lstdecisoes" runat="server" /></ItemTemplate></telerik:GridTemplateColumn>
<telerik:GridTemplateColumn UniqueName="USERATTACH" Visible="false"><ItemTemplate><asp:ImageButton ID="btnattach" runat="server" AlternateText="Attach" /></ItemTemplate></telerik:GridTemplateColumn>
<telerik:GridTemplateColumn UniqueName="USERTAG" Visible="false"><ItemTemplate><asp:ImageButton ID="btntag" runat="server" AlternateText="Important" /></ItemTemplate></telerik:GridTemplateColumn>
<telerik:GridBoundColumn UniqueName="MARKER" DataField="MarkerValue" Visible="false" />
</Columns></MasterTableView></wf:LorvavexGrid>
<wf:LorvavexGrid ID="grdListagemHistorico" runat="server" AutoGenerateColumns="false" style="display:none"><MasterTableView><Columns>
<telerik:GridBoundColumn UniqueName="ID" DataField="Id" />
<telerik:GridBoundColumn UniqueName="PROCESSOID" DataField="ProcessoId" />
<telerik:GridBoundColumn UniqueName="NOMEPROCESSO" DataField="NomeProcesso" />
<telerik:GridBoundColumn UniqueName="ETAPA" DataField="Etapa" />
<telerik:GridBoundColumn UniqueName="SUBPROCESSO" DataField="SubProcesso" />
<telerik:GridBoundColumn UniqueName="EXECUTOR" DataField="Executor" />
<telerik:GridBoundColumn UniqueName="EXECUCAO" DataField="Execucao" />
<telerik:GridBoundColumn UniqueName="ACAO" DataField="Acao" />
<telerik:GridBoundColumn UniqueName="DESCRICAO" DataField="Descricao" />
<telerik:GridBoundColumn UniqueName="STATUS" DataField="Status" />
<telerik:GridBoundColumn UniqueName="FINALIZADO" DataField="Finalizado" />
</Columns></MasterTableView></wf:LorvavexGrid>
<asp:Button ID="btndelete" runat="server" />
<asp:Button ID="btnexecute" runat="server" />
<asp:Button ID="btnexport" runat="server" />
<asp:Button ID="btnexportHistory" runat="server" />
<asp:HiddenField ID="PostBackHidden" runat="server" OnValueChanged="PostBackHidden_ValueChanged" />
<asp:HiddenField ID="hidGrafico" runat="server" />
</ContentTemplate></asp:UpdatePanel>
<telerik:RadToolTipManager ID="myTooltipManager" runat="server" />
<uc:LorvavexLoader ID="LorvavexLoader" runat="server" />
<telerik:RadWindowManager ID="CustomWindowManager" runat="server" />
<telerik:RadWindow ID="WFListCustom" runat="server" />
