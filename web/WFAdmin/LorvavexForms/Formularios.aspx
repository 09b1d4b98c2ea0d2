<%@ Page Language="C#" AutoEventWireup="false" Inherits="Lorvavex.Forms.UI.Formularios" MasterPageFile="~/WFAdmin/AdmMaster.Master" %>
<%@ Register Src="~/WFControls/WFPagePicker.ascx" TagPrefix="uc" TagName="WFPagePicker" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
<asp:Literal ID="lnkadd" runat="server" />
<asp:Literal ID="lnkconfig" runat="server" />
<asp:Literal ID="lnktest" runat="server" />
<asp:Literal ID="lnkdelete" runat="server" />
<asp:Literal ID="lnkrefresh" runat="server" />
<asp:LinkButton ID="lnkexport" runat="server" />
<asp:Literal ID="lnkdownload" runat="server" />
<asp:Literal ID="lnkupload" runat="server" />
<uc:WFPagePicker ID="portalpicker" runat="server" />
<asp:Label ID="lblName" runat="server" />
<asp:TextBox ID="txtName" runat="server" />
<asp:Button ID="btnbuscar" runat="server" />
<asp:UpdatePanel ID="updateform" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
<telerik:RadGrid ID="grdFormulario" runat="server"><MasterTableView><Columns><telerik:GridBoundColumn UniqueName="Id" DataField="Id" /><telerik:GridBoundColumn UniqueName="Titulo" DataField="Titulo" /><telerik:GridBoundColumn UniqueName="Apelido" DataField="Apelido" /><telerik:GridBoundColumn UniqueName="Editor" DataField="Editor" /><telerik:GridBoundColumn UniqueName="DataPublicacao" DataField="DataPublicacao" /><telerik:GridBoundColumn UniqueName="Publisher" DataField="Publisher" /><telerik:GridBoundColumn UniqueName="Version" DataField="Version" /><telerik:GridTemplateColumn UniqueName="TPL"><ItemTemplate><asp:Image ID="imgPublished" runat="server" /><asp:Label ID="lblEditor" runat="server" /><asp:Label ID="lblPublisher" runat="server" /><asp:Label ID="lblVersion" runat="server" /></ItemTemplate></telerik:GridTemplateColumn></Columns></MasterTableView></telerik:RadGrid>
<asp:HiddenField ID="PostBackHidden" runat="server" />
<asp:HiddenField ID="SelectedAreaId" runat="server" />
<wf:WindowManager ID="EditWindow" runat="server" />
<telerik:RadWindow ID="ExportDialog" runat="server" />
<telerik:RadWindow ID="ImportDialog" runat="server" />
</asp:Content>
