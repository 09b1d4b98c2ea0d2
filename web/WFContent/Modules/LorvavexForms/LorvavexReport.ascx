<%@ Control Language="C#" AutoEventWireup="false" Inherits="Lorvavex.Forms.UI.LorvavexReport" %>
<%@ Register TagPrefix="lfe" Namespace="Lorvavex.Forms.Engine.ServerControls" Assembly="Lorvavex.Forms.Engine" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<lfe:FormDataController ID="fdcDataControl" runat="server" />
<asp:Panel ID="pnlTitle" runat="server"><asp:Literal ID="litTitle" runat="server" /></asp:Panel>
<asp:PlaceHolder ID="phReportScript" runat="server"><script type="text/javascript">
// A record of the report in its dialog; with a post-back target, the report lists again once the dialog closes.
function OpenReportPopUp(url, title, width, height, postBackTarget) {
    var dialog = window.radopen(url, 'ReportDialog');
    dialog.set_title(title);
    dialog.setSize(parseInt(width, 10), parseInt(height, 10));
    if (postBackTarget) {
        var close = dialog.close;
        dialog.close = dialog.Close = function (arg) { dialog.close = dialog.Close = close; close(arg); __doPostBack(postBackTarget, ''); };
    }
}
</script></asp:PlaceHolder>
<asp:Panel ID="pnlFilters" runat="server">
<asp:PlaceHolder ID="phFilters" runat="server" />
<asp:Button ID="btnsearch" runat="server" />
</asp:Panel>
<asp:Panel ID="pnlCharts" runat="server"><asp:PlaceHolder ID="phCharts" runat="server" /></asp:Panel>
<telerik:RadWindowManager ID="PopUpWindows" runat="server" />
<telerik:RadWindow ID="ReportDialog" runat="server" />
<asp:Panel ID="pnlAdd" runat="server"><asp:Button ID="btnAdd" runat="server" /></asp:Panel>
<asp:Panel ID="pnlFormEdit" runat="server" Visible="false"><lfe:FormLoader ID="flFormEdit" runat="server" /></asp:Panel>
<asp:Panel ID="pnlGrid" runat="server">
<telerik:RadGrid ID="grdItems" runat="server"><MasterTableView><Columns>
<telerik:GridTemplateColumn UniqueName="EDTCTRL"><ItemTemplate><asp:ImageButton ID="btnEdit" runat="server" AlternateText="edit" /></ItemTemplate></telerik:GridTemplateColumn>
<telerik:GridTemplateColumn UniqueName="DELCTRL"><ItemTemplate><asp:ImageButton ID="btnDel" runat="server" AlternateText="x" /></ItemTemplate></telerik:GridTemplateColumn>
<telerik:GridTemplateColumn UniqueName="VIEWCTRL"><ItemTemplate><asp:HyperLink ID="lnkView" runat="server" Text="view" /></ItemTemplate></telerik:GridTemplateColumn>
</Columns></MasterTableView></telerik:RadGrid>
<asp:LinkButton ID="lnkRefresh" runat="server" />
</asp:Panel>
<asp:Button ID="btnExportCSV" runat="server" />
<asp:Button ID="btnExportXLS" runat="server" />
