<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.ValdaRex.UI.Logs" MasterPageFile="~/WFAdmin/AdmMaster.Master" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
<asp:HyperLink ID="lnkdelete" runat="server" />
<asp:HyperLink ID="lnkrefresh" runat="server" />
<asp:LinkButton ID="lnkExport" runat="server" />
<asp:UpdateProgress ID="UpdateProgress1" runat="server"><ProgressTemplate></ProgressTemplate></asp:UpdateProgress>
<asp:UpdatePanel ID="updateform" runat="server"><ContentTemplate>
<asp:Label ID="lblcategory" runat="server" />
<asp:DropDownList ID="lstcategory" runat="server" />
<asp:Label ID="lbltype" runat="server" />
<asp:DropDownList ID="lsttype" runat="server" />
<asp:Label ID="lbldatefrom" runat="server" />
<wf:DatePicker ID="datefrom" runat="server" />
<asp:Label ID="lbldateto" runat="server" />
<wf:DatePicker ID="dateto" runat="server" />
<asp:Button ID="btnbuscar" runat="server" />
<asp:ObjectDataSource ID="LogODS" runat="server" TypeName="DrataVia.ValdaRex.Management.ObjectDataSources.Logs, DrataVia.ValdaRex.Management" SelectMethod="GetItems" SelectCountMethod="CountItems" SortParameterName="Column" EnablePaging="true" MaximumRowsParameterName="MaximumRows" StartRowIndexParameterName="StartRowIndex">
<SelectParameters>
<asp:ControlParameter Name="Category" Type="String" ControlID="lstcategory" PropertyName="SelectedValue" />
<asp:ControlParameter Name="LogType" Type="Int32" ControlID="lsttype" PropertyName="SelectedValue" />
<asp:ControlParameter Name="FromDate" Type="String" ControlID="datefrom" PropertyName="Text" />
<asp:ControlParameter Name="ToDate" Type="String" ControlID="dateto" PropertyName="Text" />
</SelectParameters>
</asp:ObjectDataSource>
<telerik:RadGrid ID="grdLog" runat="server" AutoGenerateColumns="false"><MasterTableView><Columns><telerik:GridBoundColumn DataField="EventCategory" /><telerik:GridBoundColumn DataField="EventTimeStamp" /><telerik:GridBoundColumn DataField="EventMessage" /><telerik:GridBoundColumn DataField="UserName" /></Columns></MasterTableView></telerik:RadGrid>
<asp:HiddenField ID="PostBackHidden" runat="server" />
</ContentTemplate></asp:UpdatePanel>
<telerik:RadGrid ID="printgrid" runat="server" AutoGenerateColumns="false" Visible="false"><MasterTableView><Columns><telerik:GridBoundColumn DataField="Id" /><telerik:GridBoundColumn DataField="EventCategory" /><telerik:GridBoundColumn DataField="EventTimeStamp" /><telerik:GridBoundColumn DataField="EventMessage" /><telerik:GridBoundColumn DataField="UserName" /><telerik:GridBoundColumn DataField="EventCode" /><telerik:GridBoundColumn DataField="EventType" /><telerik:GridBoundColumn DataField="Url" /><telerik:GridBoundColumn DataField="UserAddress" /><telerik:GridBoundColumn DataField="UserAuthType" /></Columns></MasterTableView></telerik:RadGrid>
<wf:WindowManager ID="EditWindow" runat="server" />
<telerik:RadWindow ID="EditDialog" runat="server" />
</asp:Content>
