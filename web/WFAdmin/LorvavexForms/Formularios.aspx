<%@ Page Language="C#" AutoEventWireup="false" Inherits="Lorvavex.Forms.UI.Formularios" MasterPageFile="~/WFAdmin/AdmMaster.Master" %>
<%@ Register Src="~/WFControls/WFPagePicker.ascx" TagPrefix="uc" TagName="WFPagePicker" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
<asp:ScriptManagerProxy runat="server"><Scripts><asp:ScriptReference Path="/WFResources/Themes/js/forms-editor.js" /></Scripts></asp:ScriptManagerProxy>
<script type="text/javascript">
function FormsListAction(action) {
    var area = document.getElementById('<%= SelectedAreaId.ClientID %>').value, form = MySelectedItem;
    if (action == 'add') return window.open('FormEdit.aspx?areaid=' + encodeURIComponent(area), 'formseditor');
    if (action == 'upload') return window.radopen('FormImport.aspx?areaid=' + encodeURIComponent(area), 'ImportDialog');
    if (action == 'refresh') return postBackHiddenField('<%= PostBackHidden.ClientID %>');
    if (!form) return alert('<%= SelectAFormMessage %>');
    if (action == 'config') return openEditor(form, false);
    if (action == 'test') return window.radopen('Tests/FormTest.aspx?FormId=' + encodeURIComponent(form) + '&VIEWCURRENT=TRUE', null);
    if (action == 'delete' && confirm('<%= ConfirmDeleteMessage %>')) return postBackHiddenField('<%= PostBackHidden.ClientID %>', 'DELETE-' + form);
    if (action == 'download') return postBackHiddenField('<%= PostBackHidden.ClientID %>', 'EXPORT-' + form);
}
</script>
<a href="javascript:FormsListAction('add')"><asp:Literal ID="lnkadd" runat="server" /></a>
<a href="javascript:FormsListAction('config')"><asp:Literal ID="lnkconfig" runat="server" /></a>
<a href="javascript:FormsListAction('test')"><asp:Literal ID="lnktest" runat="server" /></a>
<a href="javascript:FormsListAction('delete')"><asp:Literal ID="lnkdelete" runat="server" /></a>
<a href="javascript:FormsListAction('refresh')"><asp:Literal ID="lnkrefresh" runat="server" /></a>
<asp:LinkButton ID="lnkexport" runat="server" />
<a href="javascript:FormsListAction('download')"><asp:Literal ID="lnkdownload" runat="server" /></a>
<a href="javascript:FormsListAction('upload')"><asp:Literal ID="lnkupload" runat="server" /></a>
<uc:WFPagePicker ID="portalpicker" runat="server" ShowArea="true" />
<asp:Label ID="lblName" runat="server" />
<asp:TextBox ID="txtName" runat="server" />
<asp:Button ID="btnbuscar" runat="server" />
<asp:UpdatePanel ID="updateform" runat="server"><ContentTemplate>
<telerik:RadGrid ID="grdFormulario" runat="server"><MasterTableView><Columns>
<telerik:GridTemplateColumn UniqueName="TPL"><ItemTemplate><asp:Image ID="imgPublished" runat="server" /></ItemTemplate></telerik:GridTemplateColumn>
<telerik:GridBoundColumn UniqueName="Id" DataField="Id" />
<telerik:GridBoundColumn UniqueName="Titulo" DataField="Titulo" />
<telerik:GridBoundColumn UniqueName="Apelido" DataField="Apelido" />
<telerik:GridTemplateColumn UniqueName="Editor"><ItemTemplate><asp:Label ID="lblEditor" runat="server" /></ItemTemplate></telerik:GridTemplateColumn>
<telerik:GridBoundColumn UniqueName="DataPublicacao" DataField="DataPublicacao" />
<telerik:GridTemplateColumn UniqueName="Publisher"><ItemTemplate><asp:Label ID="lblPublisher" runat="server" /></ItemTemplate></telerik:GridTemplateColumn>
<telerik:GridTemplateColumn UniqueName="Version"><ItemTemplate><asp:Label ID="lblVersion" runat="server" /></ItemTemplate></telerik:GridTemplateColumn>
</Columns></MasterTableView></telerik:RadGrid>
</ContentTemplate></asp:UpdatePanel>
<asp:HiddenField ID="PostBackHidden" runat="server" />
<asp:HiddenField ID="SelectedAreaId" runat="server" />
<wf:WindowManager ID="EditWindow" runat="server" />
<telerik:RadWindow ID="ExportDialog" runat="server" />
<telerik:RadWindow ID="ImportDialog" runat="server" />
</asp:Content>
