<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.ValdaRex.UI.Users" MasterPageFile="~/WFAdmin/AdmMaster.Master" %>
<%@ Register Src="~/WFControls/WFPagePicker.ascx" TagPrefix="uc" TagName="WFPagePicker" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
<asp:HyperLink ID="lnkadd" runat="server" />
<asp:HyperLink ID="lnkedit" runat="server" />
<asp:HyperLink ID="lnkdelete" runat="server" />
<asp:HyperLink ID="lnkrefresh" runat="server" />
<asp:LinkButton ID="lnkExport" runat="server" />
<asp:HyperLink ID="lnkClone" runat="server" />
<asp:PlaceHolder ID="phportal" runat="server" />
<asp:UpdateProgress ID="UpdateProgress1" runat="server"><ProgressTemplate></ProgressTemplate></asp:UpdateProgress>
<asp:UpdatePanel ID="updateform" runat="server"><ContentTemplate>
<uc:WFPagePicker ID="portalpicker" runat="server" />
<asp:Label ID="lblname" runat="server" />
<asp:TextBox ID="txtusername" runat="server" />
<asp:Label ID="lblgroup" runat="server" />
<wf:RolePicker ID="rolepicker" runat="server" />
<asp:Label ID="lblprofile" runat="server" />
<wf:RoleGroupPicker ID="rolegrouppicker" runat="server" />
<asp:Label ID="lblStatus" runat="server" />
<asp:DropDownList ID="ddlStatus" runat="server" />
<asp:Button ID="btnbuscar" runat="server" />
<asp:ObjectDataSource ID="UserODS" runat="server" TypeName="DrataVia.ValdaRex.Management.ObjectDataSources.User, DrataVia.ValdaRex.Management" SelectMethod="GetItems" SelectCountMethod="CountItems" SortParameterName="Column" EnablePaging="true" MaximumRowsParameterName="MaximumRows" StartRowIndexParameterName="StartRowIndex">
<SelectParameters>
<asp:ControlParameter Name="PortalId" Type="Int32" ControlID="portalpicker" PropertyName="CurrentPortal" />
<asp:ControlParameter Name="Username" Type="String" ControlID="txtusername" PropertyName="Text" />
<asp:ControlParameter Name="UserRole" Type="Int32" ControlID="rolepicker" PropertyName="SelectedValue" />
<asp:ControlParameter Name="UserRoleGroup" Type="Int32" ControlID="rolegrouppicker" PropertyName="SelectedValue" />
<asp:ControlParameter Name="UserStatus" Type="String" ControlID="ddlStatus" PropertyName="SelectedValue" />
</SelectParameters>
</asp:ObjectDataSource>
<telerik:RadGrid ID="grdUser" runat="server" AutoGenerateColumns="false"><MasterTableView><Columns><telerik:GridBoundColumn DataField="Id" /><telerik:GridBoundColumn DataField="Guid" /><telerik:GridBoundColumn DataField="FullName" /><telerik:GridBoundColumn DataField="Email" /><telerik:GridBoundColumn DataField="Login" /><telerik:GridBoundColumn DataField="WinLogon" /></Columns></MasterTableView></telerik:RadGrid>
<asp:HiddenField ID="PostBackHidden" runat="server" />
<asp:HiddenField ID="SelectedPortalId" runat="server" />
</ContentTemplate></asp:UpdatePanel>
<wf:WindowManager ID="EditWindow" runat="server" />
<telerik:RadWindow ID="EditDialog" runat="server" />
</asp:Content>
