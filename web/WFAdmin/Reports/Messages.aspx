<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.ValdaRex.UI.Messages" MasterPageFile="~/WFAdmin/AdmMaster.Master" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
<asp:HyperLink ID="lnkdelete" runat="server" />
<asp:HyperLink ID="lnkrefresh" runat="server" />
<asp:LinkButton ID="lnkExport" runat="server" />
<asp:UpdatePanel ID="updateform" runat="server"><ContentTemplate>
<asp:Label ID="lblcategory" runat="server" />
<asp:DropDownList ID="lstcategory" runat="server" />
<asp:Button ID="btnbuscar" runat="server" />
<asp:Label ID="lbldatefrom" runat="server" />
<wf:DatePicker ID="datefrom" runat="server" />
<asp:Label ID="lbldateto" runat="server" />
<wf:DatePicker ID="dateto" runat="server" />
<asp:ObjectDataSource ID="MessageODS" runat="server" TypeName="DrataVia.ValdaRex.Management.ObjectDataSources.Message, DrataVia.ValdaRex.Management" SelectMethod="GetItems">
<SelectParameters>
<asp:ControlParameter Name="Category" Type="String" ControlID="lstcategory" PropertyName="SelectedValue" />
<asp:ControlParameter Name="FromDate" Type="String" ControlID="datefrom" PropertyName="Text" />
<asp:ControlParameter Name="ToDate" Type="String" ControlID="dateto" PropertyName="Text" />
</SelectParameters>
</asp:ObjectDataSource>
<telerik:RadGrid ID="grdMessage" runat="server" AutoGenerateColumns="false" DataSourceID="MessageODS"><MasterTableView><Columns><telerik:GridBoundColumn DataField="Id" /><telerik:GridBoundColumn DataField="Category" /><telerik:GridBoundColumn DataField="PublishDate" /><telerik:GridBoundColumn DataField="Message" /></Columns></MasterTableView></telerik:RadGrid>
<asp:HiddenField ID="PostBackHidden" runat="server" />
</ContentTemplate></asp:UpdatePanel>
</asp:Content>
