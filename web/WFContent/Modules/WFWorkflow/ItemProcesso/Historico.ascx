<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.Historico" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<asp:PlaceHolder ID="phsubprocess" runat="server" />
<asp:DropDownList ID="ddlSubprocess" runat="server" />
<asp:Panel ID="pnlHistorico" runat="server" />
<telerik:RadGrid ID="grdHistorico" runat="server" />
<asp:Button ID="btnExport" runat="server" />
