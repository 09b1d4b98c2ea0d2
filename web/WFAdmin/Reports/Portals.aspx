<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.ValdaRex.UI.Portals" MasterPageFile="~/WFAdmin/AdmMaster.Master" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
<asp:HyperLink ID="lnkdelete" runat="server" />
<asp:HyperLink ID="lnkrefresh" runat="server" />
<asp:LinkButton ID="lnkExport" runat="server" />
<asp:UpdateProgress ID="UpdateProgress1" runat="server"><ProgressTemplate></ProgressTemplate></asp:UpdateProgress>
<asp:UpdatePanel ID="updateform" runat="server"><ContentTemplate>
<asp:Label ID="lbldatefrom" runat="server" />
<wf:DatePicker ID="datefrom" runat="server" />
<asp:Label ID="lbldateto" runat="server" />
<wf:DatePicker ID="dateto" runat="server" />
<asp:Button ID="btnbuscar" runat="server" />
<asp:HiddenField ID="PostBackHidden" runat="server" />
<telerik:RadHtmlChart ID="chtAccess" runat="server"><PlotArea><Series><telerik:ColumnSeries DataFieldY="HITCOUNT" /></Series><XAxis DataLabelsField="ITEMNAME" /></PlotArea></telerik:RadHtmlChart>
<telerik:RadGrid ID="grdLog" runat="server" AutoGenerateColumns="false"><MasterTableView><Columns><telerik:GridBoundColumn DataField="ITEMNAME" /><telerik:GridBoundColumn DataField="HITCOUNT" /></Columns></MasterTableView></telerik:RadGrid>
</ContentTemplate></asp:UpdatePanel>
<wf:WindowManager ID="EditWindow" runat="server" />
<telerik:RadWindow ID="EditDialog" runat="server" />
</asp:Content>
