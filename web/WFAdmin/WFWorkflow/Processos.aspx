<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.Processos" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<%@ Register TagPrefix="uc" TagName="WFPagePicker" Src="~/WFControls/WFPagePicker.ascx" %>
<html>
<head runat="server"></head>
<form id="form1" runat="server">
<asp:ScriptManager runat="server"><Scripts><asp:ScriptReference Path="/WFResources/Themes/js/wf-admin.js" /></Scripts></asp:ScriptManager>
<asp:HyperLink ID="lnkadd" runat="server" />
<asp:HyperLink ID="lnkpreview" runat="server" />
<asp:HyperLink ID="lnkdelete" runat="server" />
<asp:HyperLink ID="lnkrefresh" runat="server" />
<asp:LinkButton ID="lnkExport" runat="server" />
<asp:HyperLink ID="lnkdownload" runat="server" />
<asp:HyperLink ID="lnkupload" runat="server" />
<asp:HyperLink ID="lnkRestore" runat="server" />
<asp:HyperLink ID="lnkdocument" runat="server" />
<asp:UpdatePanel ID="updateform" runat="server"><ContentTemplate>
<uc:WFPagePicker ID="portalpicker" runat="server" ShowArea="true" />
<asp:Label ID="lblName" runat="server" />
<asp:TextBox ID="txtName" runat="server" />
<asp:Button ID="btnbuscar" runat="server" />
<telerik:RadGrid ID="grdProcesso" runat="server" AutoGenerateColumns="false">
<MasterTableView>
<Columns>
<telerik:GridTemplateColumn UniqueName="STATUS"><ItemTemplate><asp:Image ID="imgPublished" runat="server" /><asp:Image ID="imgManagersNotConfigured" runat="server" Visible="false" /><asp:Image ID="imgEdicao" runat="server" /></ItemTemplate></telerik:GridTemplateColumn>
<telerik:GridBoundColumn UniqueName="ID" DataField="Id" />
<telerik:GridBoundColumn UniqueName="NOME" DataField="Nome" />
<telerik:GridBoundColumn UniqueName="ATIVO" DataField="Ativo" />
<telerik:GridBoundColumn UniqueName="ATIVACAO" DataField="Ativacao" Visible="false" />
<telerik:GridBoundColumn UniqueName="ALTERACAO" DataField="Alteracao" />
<telerik:GridBoundColumn UniqueName="LASTEDITOR" DataField="LastEditor" />
<telerik:GridTemplateColumn UniqueName="MANAGERS"><ItemTemplate><%# Eval("Managers") %></ItemTemplate></telerik:GridTemplateColumn>
</Columns>
</MasterTableView>
</telerik:RadGrid>
<asp:HiddenField ID="PostBackHidden" runat="server" />
<asp:HiddenField ID="SelectedAreaId" runat="server" />
</ContentTemplate></asp:UpdatePanel>
<wf:WindowManager ID="EditWindow" runat="server" />
<telerik:RadWindow ID="ImportDialog" runat="server" />
<telerik:RadWindow ID="ExportDialog" runat="server" />
<telerik:RadWindow ID="DocumentDialog" runat="server" />
</form>
</html>
