<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.ValdaRex.BaseModules.UI.Noticia" MasterPageFile="~/WFAdmin/AdmMaster.Master" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
<asp:HyperLink ID="lnkadd" runat="server" />
<asp:HyperLink ID="lnkedit" runat="server" />
<asp:HyperLink ID="lnkdelete" runat="server" />
<asp:HyperLink ID="lnkrefresh" runat="server" />
<asp:LinkButton ID="lnkExport" runat="server" />
<asp:TextBox ID="txtTitleSearch" runat="server" />
<asp:Label ID="lbldatefrom" runat="server" />
<wf:DatePicker ID="datefrom" runat="server" />
<asp:Label ID="lbldateto" runat="server" />
<wf:DatePicker ID="dateto" runat="server" />
<asp:DropDownList ID="ddlEditoriasSearch" runat="server" />
<asp:Button ID="btnbuscar" runat="server" />
<asp:UpdatePanel ID="UpdatePanel" runat="server"><ContentTemplate>
<telerik:RadGrid ID="gridNoticia" runat="server" AutoGenerateColumns="false"><MasterTableView><Columns>
<telerik:GridBoundColumn DataField="Titulo" />
<telerik:GridTemplateColumn><ItemTemplate><asp:Label ID="lblpublish" runat="server" /></ItemTemplate></telerik:GridTemplateColumn>
<telerik:GridTemplateColumn><ItemTemplate><asp:Label ID="lbleditorias" runat="server" /></ItemTemplate></telerik:GridTemplateColumn>
<telerik:GridTemplateColumn><ItemTemplate><asp:Label ID="lblcriador" runat="server" /></ItemTemplate></telerik:GridTemplateColumn>
</Columns></MasterTableView></telerik:RadGrid>
<asp:HiddenField ID="PostBackHidden" runat="server" />
</ContentTemplate></asp:UpdatePanel>
<wf:WindowManager ID="EditWindow" runat="server" />
<telerik:RadWindow ID="EditDialog" runat="server" />
</asp:Content>
