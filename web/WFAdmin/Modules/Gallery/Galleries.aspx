<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.ValdaRex.BaseModules.UI.Galleries" MasterPageFile="~/WFAdmin/AdmMaster.Master" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<%@ Register Src="~/WFControls/WFPagePicker.ascx" TagPrefix="uc" TagName="WFPagePicker" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
<asp:HyperLink ID="lnkadd" runat="server" />
<asp:HyperLink ID="lnkedit" runat="server" />
<asp:HyperLink ID="lnkdelete" runat="server" />
<asp:HyperLink ID="lnkrefresh" runat="server" />
<asp:LinkButton ID="lnkExport" runat="server" />
<asp:UpdatePanel ID="updateform" runat="server"><ContentTemplate>
<uc:WFPagePicker ID="portalpicker" runat="server" ShowArea="true" AddSelect="true" />
<asp:Button ID="btnbuscar" runat="server" />
<telerik:RadGrid ID="grdGalleries" runat="server" AutoGenerateColumns="false"><MasterTableView><Columns>
<telerik:GridBoundColumn DataField="Description" />
</Columns></MasterTableView></telerik:RadGrid>
<asp:HiddenField ID="PostBackHidden" runat="server" />
<asp:HiddenField ID="AreaId" runat="server" />
</ContentTemplate></asp:UpdatePanel>
<wf:WindowManager ID="EditWindow" runat="server" />
<telerik:RadWindow ID="EditDialog" runat="server" />
</asp:Content>
