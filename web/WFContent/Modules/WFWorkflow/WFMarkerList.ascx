<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.WFMarkerList" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<asp:Label ID="lblReportDate" runat="server" />
<wf:LorvavexGrid ID="grdLista" runat="server" />
<telerik:RadToolTipManager ID="myTooltipManager" runat="server" />
