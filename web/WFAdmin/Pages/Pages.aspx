<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.ValdaRex.UI.Pages" MasterPageFile="~/WFAdmin/AdmMaster.Master" %>
<%@ Register Src="~/WFControls/WFPagePicker.ascx" TagPrefix="uc" TagName="WFPagePicker" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
<asp:HyperLink ID="lnkadd" runat="server" />
<asp:HyperLink ID="lnkconfig" runat="server" />
<asp:HyperLink ID="lnkpreview" runat="server" />
<asp:HyperLink ID="lnkhome" runat="server" />
<asp:HyperLink ID="lnkdelete" runat="server" />
<asp:HyperLink ID="lnkrefresh" runat="server" />
<asp:HyperLink ID="lnkdownload" runat="server" />
<asp:HyperLink ID="lnkupload" runat="server" />
<asp:HyperLink ID="lnkcopy" runat="server" />
<asp:HyperLink ID="lnkTheme" runat="server" />
<asp:LinkButton ID="lnkExport" runat="server" />
<asp:UpdateProgress ID="UpdateProgress1" runat="server"><ProgressTemplate></ProgressTemplate></asp:UpdateProgress>
<asp:UpdatePanel ID="updateform" runat="server"><ContentTemplate>
<uc:WFPagePicker ID="portalpicker" runat="server" ShowArea="true" />
<asp:Label ID="lblstatus" runat="server" />
<asp:DropDownList ID="lststatus" runat="server" />
<asp:Label ID="lblname" runat="server" />
<asp:TextBox ID="txtalias" runat="server" />
<asp:Button ID="btnbuscar" runat="server" />
<asp:ObjectDataSource ID="PageODS" runat="server" TypeName="DrataVia.ValdaRex.Management.ObjectDataSources.Page, DrataVia.ValdaRex.Management" SelectMethod="GetItems" SelectCountMethod="CountItems" SortParameterName="Column" EnablePaging="true" MaximumRowsParameterName="MaximumRows" StartRowIndexParameterName="StartRowIndex">
<SelectParameters>
<asp:ControlParameter Name="AreaId" Type="Int32" ControlID="portalpicker" PropertyName="CurrentArea" />
<asp:ControlParameter Name="Status" Type="Int32" ControlID="lststatus" PropertyName="SelectedValue" />
<asp:ControlParameter Name="PageAlias" Type="String" ControlID="txtalias" PropertyName="Text" />
</SelectParameters>
</asp:ObjectDataSource>
<telerik:RadGrid ID="grdPage" runat="server" AutoGenerateColumns="false" DataSourceID="PageODS"><MasterTableView><Columns><telerik:GridBoundColumn DataField="Id" /><telerik:GridTemplateColumn><ItemTemplate><asp:Label ID="lblHome" runat="server" /></ItemTemplate></telerik:GridTemplateColumn><telerik:GridTemplateColumn><ItemTemplate><asp:Label ID="lblPublished" runat="server" /></ItemTemplate></telerik:GridTemplateColumn><telerik:GridBoundColumn DataField="Alias" Visible="false" /><telerik:GridBoundColumn DataField="Title" /><telerik:GridBoundColumn DataField="StatusStr" /><telerik:GridBoundColumn DataField="LastPublish" /><telerik:GridBoundColumn DataField="LastPublisher" /></Columns></MasterTableView></telerik:RadGrid>
<asp:HiddenField ID="PostBackHidden" runat="server" />
<asp:HiddenField ID="SelectedAreaId" runat="server" />
</ContentTemplate></asp:UpdatePanel>
<wf:WindowManager ID="EditWindow" runat="server" />
<telerik:RadWindow ID="EditDialog" runat="server" />
<telerik:RadWindow ID="ImportDialog" runat="server" />
</asp:Content>
