<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.EtapaSla" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<html>
<head runat="server"></head>
<form id="form1" runat="server">
<asp:ScriptManager runat="server"><Scripts><asp:ScriptReference Path="/WFResources/Themes/js/wf-admin.js" /></Scripts></asp:ScriptManager>
<script type="text/javascript">function ShowNewForm() { window.radopen("EtapaSlaEdit.aspx", "EditDialog"); }</script>
<asp:HyperLink ID="lnkadd" runat="server" />
<asp:HyperLink ID="lnkedit" runat="server" />
<asp:HyperLink ID="lnkdelete" runat="server" />
<asp:HyperLink ID="lnkrefresh" runat="server" />
<asp:LinkButton ID="lnkExport" runat="server" />
<asp:ObjectDataSource ID="EtapaSlaODS" runat="server" TypeName="DrataVia.WFWorkflow.Services.ObjectDataSources.EtapaSla, DrataVia.WFWorkflow.Services" SelectMethod="GetItems" SelectCountMethod="CountItems" SortParameterName="Column" EnablePaging="true" MaximumRowsParameterName="MaximumRows" StartRowIndexParameterName="StartRowIndex" />
<asp:UpdatePanel ID="updateform" runat="server" />
<telerik:RadGrid ID="grdEtapaSla" runat="server" DataSourceID="EtapaSlaODS" AutoGenerateColumns="false">
<MasterTableView>
<Columns>
<telerik:GridTemplateColumn UniqueName="ATRASO"><ItemTemplate><asp:Image ID="imgAtraso" runat="server" /></ItemTemplate></telerik:GridTemplateColumn>
<telerik:GridBoundColumn UniqueName="ID" DataField="Id" />
<telerik:GridBoundColumn UniqueName="NOME" DataField="Nome" />
<telerik:GridBoundColumn UniqueName="COR" DataField="Cor" />
<telerik:GridBoundColumn UniqueName="ORDEM" DataField="Ordem" />
</Columns>
</MasterTableView>
</telerik:RadGrid>
<asp:HiddenField ID="PostBackHidden" runat="server" />
<wf:WindowManager ID="EditWindow" runat="server" />
<telerik:RadWindow ID="EditDialog" runat="server" />
</form>
</html>
