<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.ValdaRex.UI.AppReleases" MasterPageFile="~/WFAdmin/AdmMaster.Master" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
<asp:LinkButton ID="lnkExport" runat="server" />
<asp:Label ID="regitradolabel" runat="server" />
<asp:Label ID="registradoinfo" runat="server" />
<asp:Label ID="servidorlabel" runat="server" />
<asp:Label ID="servidorinfo" runat="server" />
<asp:Label ID="expiracaolicensalabel" runat="server" />
<asp:Label ID="expiracaolicensainfo" runat="server" />
<asp:Label ID="formsmobilelabel" runat="server" />
<asp:Label ID="formsmobileinfo" runat="server" />
<asp:Label ID="frameworklabel" runat="server" />
<asp:Label ID="frameworkinfo" runat="server" />
<asp:Label ID="formslabel" runat="server" />
<asp:Label ID="formsinfo" runat="server" />
<asp:Label ID="processolabel" runat="server" />
<asp:Label ID="processoinfo" runat="server" />
<asp:Label ID="contentlabel" runat="server" />
<asp:Label ID="contentinfo" runat="server" />
<asp:Label ID="databaselabelFramework" runat="server" />
<asp:Label ID="databaseinfoFramework" runat="server" />
<asp:Label ID="databaselabelForms" runat="server" />
<asp:Label ID="databaseinfoForms" runat="server" />
<asp:Label ID="databaselabelMobile" runat="server" />
<asp:Label ID="databaseinfoMobile" runat="server" />
<asp:Label ID="abrirdetalhes" runat="server" />
<asp:Label ID="fechardetalhes" runat="server" />
<telerik:RadGrid ID="grdApps" runat="server" AutoGenerateColumns="false"><MasterTableView><Columns><telerik:GridBoundColumn DataField="InternalName" /><telerik:GridBoundColumn DataField="FileDescription" /><telerik:GridBoundColumn DataField="CompanyName" /><telerik:GridBoundColumn DataField="ProductName" /><telerik:GridBoundColumn DataField="FileVersion" /><telerik:GridBoundColumn DataField="ProductVersion" /></Columns></MasterTableView></telerik:RadGrid>
</asp:Content>
