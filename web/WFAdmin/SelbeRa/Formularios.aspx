<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.SelbeRa.UI.Formularios" %>
<%@ Register Src="~/WFControls/WFPagePicker.ascx" TagPrefix="uc" TagName="WFPagePicker" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<!DOCTYPE html>
<html>
<head runat="server"><title></title></head>
<body>
<form id="form1" runat="server">
<asp:ScriptManager runat="server"><Scripts><asp:ScriptReference Path="/WFResources/Themes/js/wf-admin.js" /><asp:ScriptReference Path="/WFResources/Themes/js/selbera-editor.js" /></Scripts></asp:ScriptManager>
<a href="#" onclick="return openFormsDialog('FormEdit.aspx', 'EditWindow', false);"><asp:Literal ID="lnkadd" runat="server" /></a>
<a href="#" onclick="return openEditor();"><asp:Literal ID="lnkconfig" runat="server" /></a>
<a href="#" onclick="return openFormsDialog('Editor/FormTest.aspx', 'EditWindow', true);"><asp:Literal ID="lnktest" runat="server" /></a>
<a href="#" onclick="if (MySelectedItem &amp;&amp; confirm('<%= ConfirmDeleteMessage %>')) postBackDelete('PostBackHidden'); return false;"><asp:Literal ID="lnkdelete" runat="server" /></a>
<a href="#" onclick="postBackHiddenField('PostBackHidden'); return false;"><asp:Literal ID="lnkrefresh" runat="server" /></a>
<asp:LinkButton ID="lnkexport" runat="server" />
<a href="#" onclick="return openFormsDialog('FormExport.aspx', 'ExportDialog', true);"><asp:Literal ID="lnkdownload" runat="server" /></a>
<a href="#" onclick="return openFormsDialog('FormImport.aspx', 'ImportDialog', false);"><asp:Literal ID="lnkupload" runat="server" /></a>
<uc:WFPagePicker ID="portalpicker" runat="server" ShowArea="true" />
<asp:Label ID="lblName" runat="server" />
<asp:TextBox ID="txtName" runat="server" />
<asp:Button ID="btnbuscar" runat="server" />
<asp:UpdatePanel ID="updateform" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
<telerik:RadGrid ID="grdFormulario" runat="server" AutoGenerateColumns="false"><MasterTableView><Columns>
<telerik:GridTemplateColumn UniqueName="Published"><ItemTemplate><asp:Image ID="imgPublished" runat="server" /></ItemTemplate></telerik:GridTemplateColumn>
<telerik:GridBoundColumn DataField="Id" />
<telerik:GridBoundColumn DataField="Titulo" />
<telerik:GridBoundColumn DataField="Apelido" />
<telerik:GridBoundColumn DataField="DataPublicacao" />
<telerik:GridBoundColumn DataField="PublisherName" />
</Columns></MasterTableView></telerik:RadGrid>
<asp:HiddenField ID="PostBackHidden" runat="server" />
<asp:HiddenField ID="SelectedAreaId" runat="server" />
<wf:WindowManager ID="EditWindow" runat="server" />
<telerik:RadWindow ID="ExportDialog" runat="server" />
<telerik:RadWindow ID="ImportDialog" runat="server" />
</form>
</body>
</html>
