<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.ValdaRex.UI.HeaderFooter" MasterPageFile="~/WFAdmin/AdmMaster.Master" %>
<%@ Register Src="~/WFControls/WFPagePicker.ascx" TagPrefix="uc" TagName="WFPagePicker" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
<asp:HyperLink ID="lnkadd" runat="server" />
<asp:HyperLink ID="lnkedit" runat="server" />
<asp:HyperLink ID="lnkdelete" runat="server" />
<asp:HyperLink ID="lnkrefresh" runat="server" />
<asp:UpdateProgress ID="UpdateProgress1" runat="server"><ProgressTemplate></ProgressTemplate></asp:UpdateProgress>
<asp:UpdatePanel ID="updateform" runat="server"><ContentTemplate>
<uc:WFPagePicker ID="portalpicker" runat="server" />
<asp:Button ID="btnbuscar" runat="server" />
<asp:ObjectDataSource ID="HFODS" runat="server" TypeName="DrataVia.ValdaRex.Management.ObjectDataSources.HeaderFooter, DrataVia.ValdaRex.Management" SelectMethod="GetItems" SelectCountMethod="CountItems" SortParameterName="Column" EnablePaging="true" MaximumRowsParameterName="MaximumRows" StartRowIndexParameterName="StartRowIndex">
<SelectParameters>
<asp:ControlParameter Name="PortalId" Type="Int32" ControlID="portalpicker" PropertyName="CurrentPortal" />
</SelectParameters>
</asp:ObjectDataSource>
<telerik:RadGrid ID="grdHF" runat="server" AutoGenerateColumns="false" DataSourceID="HFODS"><MasterTableView><Columns><telerik:GridBoundColumn DataField="Id" /><telerik:GridBoundColumn DataField="Alias" /></Columns></MasterTableView></telerik:RadGrid>
<asp:HiddenField ID="PostBackHidden" runat="server" />
<asp:HiddenField ID="SelectedPortalId" runat="server" />
</ContentTemplate></asp:UpdatePanel>
<wf:WindowManager ID="EditWindow" runat="server" />
<telerik:RadWindow ID="EditDialog" runat="server" />
</asp:Content>
