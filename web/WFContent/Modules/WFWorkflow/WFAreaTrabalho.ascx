<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.WFAreaTrabalho" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<%@ Register TagPrefix="wfs" Namespace="DrataVia.WFWorkflow.Services.UI" Assembly="DrataVia.WFWorkflow.Services" %>
<%@ Register TagPrefix="uc" TagName="LorvavexLoader" Src="~/WFContent/Modules/WFWorkflow/LorvavexLoader.ascx" %>
<wfs:MyList ID="lstprocesso" runat="server" />
<div id="flEtapa" runat="server"></div>
<asp:Label ID="lbletapa" runat="server" />
<wfs:MyList ID="lstetapa" runat="server" />
<div id="flData" runat="server"></div>
<asp:Label ID="lblcriacao" runat="server" />
<wf:DatePicker ID="datefrom" runat="server" />
<asp:Label ID="lblto" runat="server" />
<wf:DatePicker ID="dateto" runat="server" />
<div id="flSolicitante" runat="server"></div>
<asp:Label ID="lblsolic" runat="server" />
<wf:UserPicker ID="UserPicker" runat="server" />
<div id="flItemId" runat="server"></div>
<asp:Label ID="lblitemid" runat="server" />
<asp:TextBox ID="txtitemid" runat="server" />
<div id="flItemName" runat="server"></div>
<asp:Label ID="lblitemname" runat="server" />
<asp:TextBox ID="txtitemname" runat="server" />
<div id="flItemParam1" runat="server"></div>
<asp:Label ID="lblParam1" runat="server" />
<asp:TextBox ID="txtParam1" runat="server" />
<div id="flItemParam2" runat="server"></div>
<asp:Label ID="lblParam2" runat="server" />
<asp:TextBox ID="txtParam2" runat="server" />
<div id="flItemParam3" runat="server"></div>
<asp:Label ID="lblParam3" runat="server" />
<asp:TextBox ID="txtParam3" runat="server" />
<div id="flItemParam4" runat="server"></div>
<asp:Label ID="lblParam4" runat="server" />
<asp:TextBox ID="txtParam4" runat="server" />
<div id="flItemParam5" runat="server"></div>
<asp:Label ID="lblParam5" runat="server" />
<asp:TextBox ID="txtParam5" runat="server" />
<div id="flItemParam6" runat="server"></div>
<asp:Label ID="lblParam6" runat="server" />
<asp:TextBox ID="txtParam6" runat="server" />
<div id="flItemParam7" runat="server"></div>
<asp:Label ID="lblParam7" runat="server" />
<asp:TextBox ID="txtParam7" runat="server" />
<div id="flItemParam8" runat="server"></div>
<asp:Label ID="lblParam8" runat="server" />
<asp:TextBox ID="txtParam8" runat="server" />
<div id="flItemParam9" runat="server"></div>
<asp:Label ID="lblParam9" runat="server" />
<asp:TextBox ID="txtParam9" runat="server" />
<div id="flItemParam10" runat="server"></div>
<asp:Label ID="lblParam10" runat="server" />
<asp:TextBox ID="txtParam10" runat="server" />
<div id="flConteudo" runat="server"></div>
<asp:Label ID="lblConteudo" runat="server" />
<asp:TextBox ID="txtBusca2" runat="server" />
<div id="flFinished2" runat="server"></div>
<div id="finished2" runat="server"></div>
<asp:CheckBox ID="chkFinished2" runat="server" />
<asp:Button ID="btnBuscaAdv" runat="server" />
<asp:UpdatePanel ID="pnlAreaTrabalho" runat="server" />
<asp:Timer ID="contentTimer" runat="server" />
<asp:Panel ID="pnlListType" runat="server" />
<div id="inboxTile" runat="server"></div>
<asp:LinkButton ID="lnkInbox" runat="server" />
<asp:Label ID="lblInbox" runat="server" />
<asp:Label ID="inboxWM" runat="server" />
<asp:Label ID="lblInboxCount" runat="server" />
<div id="myItemsTile" runat="server"></div>
<asp:LinkButton ID="lnkMyItems" runat="server" />
<asp:Label ID="lblMyItems" runat="server" />
<asp:Label ID="myItemsWM" runat="server" />
<asp:Label ID="lblMyItemsCount" runat="server" />
<div id="outlookTile" runat="server"></div>
<asp:LinkButton ID="lnkOutlook" runat="server" />
<asp:Label ID="lblOutlook" runat="server" />
<asp:Label ID="outlookWM" runat="server" />
<asp:Label ID="lblOutlookCount" runat="server" />
<wf:LorvavexGrid ID="grdListagem" runat="server" />
<wf:LorvavexGrid ID="grdListagemHistorico" runat="server" />
<asp:Button ID="btndelete" runat="server" />
<asp:Button ID="btnexecute" runat="server" />
<asp:Button ID="btnexport" runat="server" />
<asp:Button ID="btnexportHistory" runat="server" />
<asp:HiddenField ID="PostBackHidden" runat="server" />
<asp:HiddenField ID="hidGrafico" runat="server" />
<telerik:RadToolTipManager ID="myTooltipManager" runat="server" />
<uc:LorvavexLoader ID="LorvavexLoader" runat="server" />
<telerik:RadWindowManager ID="CustomWindowManager" runat="server" />
<telerik:RadWindow ID="WFListCustom" runat="server" />
<asp:Panel ID="pnlBusca" runat="server" />
<asp:Panel ID="pnlBuscaSimples" runat="server" />
<asp:TextBox ID="txtBusca" runat="server" />
<asp:Button ID="btnBusca" runat="server" />
<asp:PlaceHolder ID="lnkAvancada" runat="server" />
<asp:Literal ID="lblLinkAvancada" runat="server" />
<div id="finished1" runat="server"></div>
<asp:CheckBox ID="chkfinished" runat="server" />
<asp:HyperLink ID="lnkCustomizar" runat="server" />
<asp:LinkButton ID="lnkRefresh" runat="server" />
<asp:Panel ID="pnlBuscaAvancada" runat="server" />
<asp:Label ID="lblAvancada" runat="server" />
<asp:UpdatePanel ID="pnlProcessos" runat="server" />
<div id="flProcesso" runat="server"></div>
<asp:Label ID="lblprocesso" runat="server" />
<asp:Repeater ID="rptSLAProc" runat="server" />
<asp:Repeater ID="rptProcessos" runat="server" />
<asp:Repeater ID="rptSLAStep" runat="server" />
<asp:Repeater ID="rptFields" runat="server" />
<asp:Repeater ID="rptMarker" runat="server" />
