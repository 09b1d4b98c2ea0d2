<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.SeldaNia.UI.RelatorioDinamico" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<script type="text/javascript">
function OpenEditor<%= ClientID %>(portalId, formId, areaId, id, page, edit) {
    var url = (page.indexOf('/') < 0 ? '<%= ResolveUrl("~/WFContent/Modules/SeldaNia/") %>' : '') + page + (page.indexOf('?') < 0 ? '?' : '&') +
        'PortalID=' + encodeURIComponent(portalId) + '&FormID=' + encodeURIComponent(formId) + '&AreaID=' + encodeURIComponent(areaId) +
        '&CodigoAutomatico=' + encodeURIComponent(id) + (edit ? '&Edit=' + edit : '');
    window.radopen(url, 'EditDialog');
    return false;
}
</script>
<input id="hidBusca" runat="server" type="hidden" />
<asp:Label ID="lblFormID" runat="server" Visible="false" />
<asp:Label ID="lblNomeForm" runat="server" />
<asp:Label ID="lblNomeTabela" runat="server" Visible="false" />
<asp:Label ID="lblInvisiveis" runat="server" Visible="false" />
<asp:Label ID="lblTipoRelatorio" runat="server" Visible="false" />
<asp:Panel ID="pnlSearchBox" runat="server"><asp:PlaceHolder ID="phRelatorioDinamico" runat="server" /> <asp:Button ID="btnBusca" runat="server" /></asp:Panel>
<asp:Panel ID="pnlAddNew" runat="server" Visible="false"><asp:Button ID="btnAddNew" runat="server" /></asp:Panel>
<asp:Panel ID="pnlErro" runat="server" Visible="false"><asp:Label ID="lblErro" runat="server" />
<asp:Panel ID="pnlErrosDetalhes" runat="server" Visible="false"><asp:Label ID="lblErrorDetalhes" runat="server" /></asp:Panel></asp:Panel>
<asp:Panel ID="pnlReport" runat="server" Visible="false"><telerik:RadHtmlChart ID="chtRelatorio" runat="server" /></asp:Panel>
<asp:DataGrid ID="dtgRelatorio" runat="server"><Columns>
<asp:TemplateColumn><ItemTemplate><asp:LinkButton ID="ibtnExcluir" runat="server" CommandName="Excluir" Text="x" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn><ItemTemplate><asp:LinkButton ID="ibtnEditar" runat="server" Text="edit" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn><ItemTemplate><asp:LinkButton ID="ibtnPreview" runat="server" Text="view" /></ItemTemplate></asp:TemplateColumn>
</Columns></asp:DataGrid>
<wf:WindowManager ID="EditWindow" runat="server" />
<telerik:RadWindow ID="EditDialog" runat="server" />
<asp:HiddenField ID="hidField" runat="server" />
<asp:Button ID="btnGerartxt" runat="server" Text="TXT" /> <asp:Button ID="btnGerarcsv" runat="server" Text="CSV" /> <asp:Button ID="btnGerarexcel" runat="server" Text="Excel" />
