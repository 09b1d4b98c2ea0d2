<%@ Page Language="C#" AutoEventWireup="false" Inherits="SELVILOR.Alvitix.UI.AlvitixMobile" MasterPageFile="~/WFAdmin/AdmMaster.Master" %>
<%@ Register Src="~/WFControls/WFPagePicker.ascx" TagPrefix="uc" TagName="WFPagePicker" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
<asp:ScriptManagerProxy runat="server"><Scripts><asp:ScriptReference Path="/WFResources/Themes/js/forms-editor.js" /></Scripts></asp:ScriptManagerProxy>
<asp:HyperLink ID="lnkadd" runat="server" />
<asp:HyperLink ID="lnkpreview" runat="server" />
<asp:HyperLink ID="lnkdelete" runat="server" />
<asp:HyperLink ID="lnkrefresh" runat="server" />
<asp:HyperLink ID="lnkdownload" runat="server" />
<asp:HyperLink ID="lnkupload" runat="server" />
<asp:UpdateProgress ID="UpdateProgress1" runat="server"><ProgressTemplate></ProgressTemplate></asp:UpdateProgress>
<asp:UpdatePanel ID="updateform" runat="server"><ContentTemplate>
<asp:Label ID="lblarea" runat="server" />
<uc:WFPagePicker ID="portalpicker" runat="server" ShowArea="true" />
<asp:Button ID="btnbuscar" runat="server" />
<telerik:RadGrid ID="grdFormulario" runat="server" AutoGenerateColumns="false"><MasterTableView><Columns>
<telerik:GridTemplateColumn UniqueName="PUBLISHED"><ItemTemplate><asp:Image ID="imgPublished" runat="server" /><asp:Image ID="imgEdicao" runat="server" /></ItemTemplate></telerik:GridTemplateColumn>
<telerik:GridBoundColumn UniqueName="ID" DataField="Id" />
<telerik:GridBoundColumn UniqueName="NAME" DataField="Title" />
<telerik:GridBoundColumn UniqueName="TABLENAME" DataField="TableName" />
<telerik:GridBoundColumn UniqueName="PUBLISHDATE" DataField="PublishDate" />
<telerik:GridTemplateColumn UniqueName="PUBLISHER"><ItemTemplate><asp:Label ID="lbluser" runat="server" /></ItemTemplate></telerik:GridTemplateColumn>
</Columns></MasterTableView></telerik:RadGrid>
<asp:HiddenField ID="PostBackHidden" runat="server" />
<asp:HiddenField ID="SelectedAreaId" runat="server" />
</ContentTemplate></asp:UpdatePanel>
<wf:WindowManager ID="EditWindow" runat="server" />
<telerik:RadWindow ID="ImportDialog" runat="server" />
<telerik:RadWindow ID="ExportDialog" runat="server" />
</asp:Content>
