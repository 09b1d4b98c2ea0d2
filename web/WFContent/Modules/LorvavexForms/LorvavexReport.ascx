<%@ Control Language="C#" AutoEventWireup="false" Inherits="Lorvavex.Forms.UI.LorvavexReport" %>
<%@ Register TagPrefix="lfe" Namespace="Lorvavex.Forms.Engine.ServerControls" Assembly="Lorvavex.Forms.Engine" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<lfe:FormDataController ID="fdcDataControl" runat="server" />
<asp:Panel ID="pnlTitle" runat="server" />
<asp:Literal ID="litTitle" runat="server" />
<asp:PlaceHolder ID="phReportScript" runat="server" />
<asp:Panel ID="pnlFilters" runat="server" />
<asp:PlaceHolder ID="phFilters" runat="server" />
<asp:Button ID="btnsearch" runat="server" />
<asp:Panel ID="pnlCharts" runat="server" />
<asp:PlaceHolder ID="phCharts" runat="server" />
<telerik:RadWindowManager ID="PopUpWindows" runat="server" />
<telerik:RadWindow ID="ReportDialog" runat="server" />
<asp:Panel ID="pnlGrid" runat="server" />
<asp:Panel ID="pnlAdd" runat="server" />
<asp:Button ID="btnAdd" runat="server" />
<asp:Panel ID="pnlFormEdit" runat="server" />
<lfe:FormLoader ID="flFormEdit" runat="server" />
<telerik:RadGrid ID="grdItems" runat="server"><MasterTableView><Columns><telerik:GridBoundColumn UniqueName="EDTCTRL" DataField="EDTCTRL" /><telerik:GridBoundColumn UniqueName="DELCTRL" DataField="DELCTRL" /><telerik:GridBoundColumn UniqueName="VIEWCTRL" DataField="VIEWCTRL" /></Columns></MasterTableView></telerik:RadGrid>
<asp:LinkButton ID="lnkRefresh" runat="server" />
<asp:Button ID="btnExportCSV" runat="server" />
<asp:Button ID="btnExportXLS" runat="server" />
