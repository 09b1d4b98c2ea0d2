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
<uc:WFPagePicker ID="portalpicker" runat="server" />
<asp:Label ID="lblstatus" runat="server" />
<asp:DropDownList ID="lststatus" runat="server" />
<asp:Label ID="lblname" runat="server" />
<asp:TextBox ID="txtalias" runat="server" />
<asp:Button ID="btnbuscar" runat="server" />
<asp:ObjectDataSource ID="PageODS" runat="server" />
<asp:UpdateProgress ID="UpdateProgress1" runat="server"><ProgressTemplate></ProgressTemplate></asp:UpdateProgress>
<asp:UpdatePanel ID="updateform" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
<telerik:RadGrid ID="grdPage" runat="server" />
<asp:HiddenField ID="PostBackHidden" runat="server" />
<asp:HiddenField ID="SelectedAreaId" runat="server" />
<wf:WindowManager ID="EditWindow" runat="server" />
<telerik:RadWindow ID="EditDialog" runat="server" />
<telerik:RadWindow ID="ImportDialog" runat="server" />
</asp:Content>
