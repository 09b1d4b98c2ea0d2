<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.ValdaRex.UI.UserVisits" MasterPageFile="~/WFAdmin/AdmMaster.Master" %>
<%@ Register Src="~/WFControls/WFPagePicker.ascx" TagPrefix="uc" TagName="WFPagePicker" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
<uc:WFPagePicker ID="portalpicker" runat="server" ShowArea="true" AddSelect="true" ShowPage="true" />
<asp:Label ID="lbldatefrom" runat="server" />
<wf:DatePicker ID="datefrom" runat="server" />
<asp:Label ID="lbldateto" runat="server" />
<wf:DatePicker ID="dateto" runat="server" />
<asp:Button ID="btnbuscar" runat="server" />
<asp:HyperLink ID="lnkrefresh" runat="server" />
<asp:LinkButton ID="lnkExport" runat="server" />
<asp:HiddenField ID="PostBackHidden" runat="server" />
<asp:UpdateProgress ID="UpdateProgress1" runat="server"><ProgressTemplate></ProgressTemplate></asp:UpdateProgress>
<asp:UpdatePanel ID="updateform" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
<telerik:RadGrid ID="grdLog" runat="server" AutoGenerateColumns="false"><MasterTableView><Columns><telerik:GridTemplateColumn><ItemTemplate><asp:Label ID="lbldate" runat="server" /></ItemTemplate></telerik:GridTemplateColumn><telerik:GridBoundColumn DataField="USERNAME" /><telerik:GridBoundColumn DataField="HITCOUNT" /></Columns></MasterTableView></telerik:RadGrid>
<wf:WindowManager ID="EditWindow" runat="server" />
<telerik:RadWindow ID="EditDialog" runat="server" />
</asp:Content>
