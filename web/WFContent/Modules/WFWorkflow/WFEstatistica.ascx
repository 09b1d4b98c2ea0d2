<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.WFEstatistica" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<asp:Label ID="lblPeriod" runat="server" />
<asp:DropDownList ID="ddlPeriod" runat="server" />
<asp:Literal ID="lblDtInterval" runat="server" />
<asp:Panel ID="pnCustomPeriod" runat="server" />
<asp:Label ID="lblDtSearch" runat="server" />
<wf:DatePicker ID="datefrom" runat="server" />
<asp:Label ID="lblto" runat="server" />
<wf:DatePicker ID="dateto" runat="server" />
<asp:Button ID="btnsearch" runat="server" />
<div id="h2proc" runat="server"></div>
<asp:Literal ID="lblprocesses" runat="server" />
<asp:Repeater ID="rptProcesses" runat="server" />
<div id="h2slaproc" runat="server"></div>
<asp:Literal ID="lblslaproc" runat="server" />
<asp:Repeater ID="rptSLAProc" runat="server" />
<div id="h2etapas" runat="server"></div>
<asp:Literal ID="lbletapa" runat="server" />
<asp:Repeater ID="rptStages" runat="server" />
<div id="h2slaletapa" runat="server"></div>
<asp:Literal ID="lblslaetapa" runat="server" />
<asp:Repeater ID="rptSLAStage" runat="server" />
<div id="h2produtividadeusuarios" runat="server"></div>
<asp:Literal ID="lblprodutividadeusuarios" runat="server" />
<asp:Repeater ID="rptUsers" runat="server" />
