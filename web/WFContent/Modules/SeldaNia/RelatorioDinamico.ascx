<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.SeldaNia.UI.RelatorioDinamico" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<input id="hidBusca" runat="server" type="hidden" />
<asp:Label ID="lblFormID" runat="server" />
<asp:Label ID="lblNomeForm" runat="server" />
<asp:Label ID="lblNomeTabela" runat="server" />
<asp:Label ID="lblInvisiveis" runat="server" />
<asp:Label ID="lblTipoRelatorio" runat="server" />
<asp:Panel ID="pnlSearchBox" runat="server" />
<asp:PlaceHolder ID="phRelatorioDinamico" runat="server" />
<asp:Button ID="btnBusca" runat="server" />
<asp:Panel ID="pnlAddNew" runat="server" />
<asp:Button ID="btnAddNew" runat="server" />
<asp:Panel ID="pnlErro" runat="server" />
<asp:Label ID="lblErro" runat="server" />
<asp:Panel ID="pnlErrosDetalhes" runat="server" />
<asp:Label ID="lblErrorDetalhes" runat="server" />
<asp:Panel ID="pnlReport" runat="server" />
<telerik:RadHtmlChart ID="chtRelatorio" runat="server" />
<asp:DataGrid ID="dtgRelatorio" runat="server" />
<wf:WindowManager ID="EditWindow" runat="server" />
<telerik:RadWindow ID="EditDialog" runat="server" />
<asp:HiddenField ID="hidField" runat="server" />
<asp:Button ID="btnGerartxt" runat="server" />
<asp:Button ID="btnGerarcsv" runat="server" />
<asp:Button ID="btnGerarexcel" runat="server" />
