<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.WFPainelItems" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<asp:PlaceHolder ID="navigation" runat="server" />
<asp:Button ID="btnGoBack" runat="server" />
<asp:Label ID="lblFilterDescription" runat="server" />
<asp:HiddenField ID="PriorityRefresh" runat="server" />
<telerik:RadGrid ID="grdListagem" runat="server" />
<asp:HiddenField ID="PostBackHidden" runat="server" />
<asp:PlaceHolder ID="listReassign" runat="server" />
<asp:Label ID="lblattribuser" runat="server" />
<wf:UserPicker ID="attribUser" runat="server" />
<asp:Button ID="btnatribuir" runat="server" />
<asp:PlaceHolder ID="phActions" runat="server" />
<asp:Button ID="btndelitems" runat="server" />
<asp:Button ID="btnfinishitems" runat="server" />
<asp:Button ID="btndetach" runat="server" />
<telerik:RadToolTipManager ID="myTooltipManager" runat="server" />
