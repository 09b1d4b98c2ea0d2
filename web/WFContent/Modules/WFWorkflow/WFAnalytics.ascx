<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.WFAnalytics" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<%@ Register TagPrefix="uc" TagName="LorvavexLoader" Src="~/WFContent/Modules/WFWorkflow/LorvavexLoader.ascx" %>
<%@ Register TagPrefix="uc" TagName="WFPainel" Src="~/WFContent/Modules/WFWorkflow/WFPainel.ascx" %>
<uc:WFPainel ID="Painel" runat="server" />
<asp:Panel ID="pnlBusca" runat="server" />
<asp:Panel ID="pnlBuscaSimples" runat="server" />
<asp:TextBox ID="txtBusca" runat="server" />
<asp:Button ID="btnBusca" runat="server" />
<asp:PlaceHolder ID="lnkAvancada" runat="server" />
<asp:LinkButton ID="searchtoggle" runat="server" />
<div id="finished1" runat="server"></div>
<asp:CheckBox ID="chkfinished" runat="server" />
<div id="started1" runat="server"></div>
<asp:CheckBox ID="chkstarted" runat="server" />
<asp:Panel ID="pnlBuscaAvancada" runat="server" />
<asp:Panel ID="pnlStarted" runat="server" />
<asp:Label ID="lblPeriodStarted" runat="server" />
<asp:DropDownList ID="ddlPeriodStarted" runat="server" />
<asp:Label ID="lblDtIntervalStarted" runat="server" />
<asp:Label ID="lblFromStarted" runat="server" />
<wf:DatePicker ID="datefromstarted" runat="server" />
<asp:Label ID="lblUntilStarted" runat="server" />
<wf:DatePicker ID="datetostarted" runat="server" />
<asp:Panel ID="pnlFinished" runat="server" />
<asp:Label ID="lblPeriodFinished" runat="server" />
<asp:DropDownList ID="ddlPeriodFinished" runat="server" />
<asp:Label ID="lblDtIntervalFinished" runat="server" />
<asp:Label ID="lblFromFinished" runat="server" />
<wf:DatePicker ID="datefromfinished" runat="server" />
<asp:Label ID="lblUntilFinished" runat="server" />
<wf:DatePicker ID="datetofinished" runat="server" />
<asp:Button ID="btnBuscaAdv" runat="server" />
<asp:Panel ID="pnlListType" runat="server" />
<div id="ProcessTile" runat="server"></div>
<asp:LinkButton ID="lnkProcess" runat="server" />
<asp:Label ID="lblProcess" runat="server" />
<asp:Label ID="ProcessWM" runat="server" />
<asp:Label ID="lblProcessCount" runat="server" />
<div id="GroupsTile" runat="server"></div>
<asp:LinkButton ID="lnkGroups" runat="server" />
<asp:Label ID="lblGroups" runat="server" />
<asp:Label ID="GroupsWM" runat="server" />
<asp:Label ID="lblGroupsCount" runat="server" />
<div id="UsersTile" runat="server"></div>
<asp:LinkButton ID="lnkUsers" runat="server" />
<asp:Label ID="lblUsers" runat="server" />
<asp:Label ID="UsersWM" runat="server" />
<asp:Label ID="lblUsersCount" runat="server" />
<asp:UpdatePanel ID="pnlAreaTrabalho" runat="server" />
<asp:Timer ID="contentTimer" runat="server" />
<asp:Panel ID="pnlBreadcrumb" runat="server" />
<asp:HiddenField ID="hddLevel2Id" runat="server" />
<asp:LinkButton ID="lnkLevel2" runat="server" />
<asp:Label ID="lblLevel1Spacer" runat="server" />
<asp:LinkButton ID="lnkLevel3" runat="server" />
<asp:Label ID="lblLevel2Spacer" runat="server" />
<asp:Label ID="lblLevel1" runat="server" />
<asp:HiddenField ID="PostBackHidden" runat="server" />
<asp:HiddenField ID="hidGrafico" runat="server" />
<telerik:RadToolTipManager ID="myTooltipManager" runat="server" />
<telerik:RadWindowManager ID="CustomWindowManager" runat="server" />
<telerik:RadWindow ID="WFListCustom" runat="server" />
<asp:HiddenField ID="hddLevel1Id" runat="server" />
<wf:LorvavexGrid ID="grdProcesses" runat="server" />
<wf:LorvavexGrid ID="grdProcessSteps" runat="server" />
<wf:LorvavexGrid ID="grdRoles" runat="server" />
<wf:LorvavexGrid ID="grdRoleUsers" runat="server" />
<wf:LorvavexGrid ID="grdUserRequests" runat="server" />
<wf:LorvavexGrid ID="grdUsers" runat="server" />
<asp:Button ID="btnexport" runat="server" />
<asp:Button ID="btndelitems" runat="server" />
<asp:Button ID="btnfinishitems" runat="server" />
<asp:Button ID="btndetach" runat="server" />
<uc:LorvavexLoader ID="LorvavexLoader" runat="server" />
