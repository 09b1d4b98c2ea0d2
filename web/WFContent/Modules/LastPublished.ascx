<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.ValdaRex.UI.LastPublished" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<telerik:RadGrid ID="grdpages" runat="server" AutoGenerateColumns="false"><MasterTableView><Columns><telerik:GridTemplateColumn><ItemTemplate><asp:Label ID="lblquando" runat="server" /></ItemTemplate></telerik:GridTemplateColumn><telerik:GridTemplateColumn><ItemTemplate><asp:LinkButton ID="lnkarea" runat="server" /></ItemTemplate></telerik:GridTemplateColumn><telerik:GridTemplateColumn><ItemTemplate><asp:LinkButton ID="lnkoque" runat="server" /><asp:Label ID="lbloque" runat="server" /> <asp:HyperLink ID="lnkgotopage" runat="server" /></ItemTemplate></telerik:GridTemplateColumn><telerik:GridTemplateColumn><ItemTemplate><asp:LinkButton ID="lnkpublisher" runat="server" /></ItemTemplate></telerik:GridTemplateColumn></Columns></MasterTableView></telerik:RadGrid>
<asp:Panel ID="pnldetail" runat="server">
<asp:HyperLink ID="lnkpagetitle" runat="server" />
<asp:Label ID="lbltimestamp" runat="server" />
<asp:Label ID="lblareatit" runat="server" />
<asp:Label ID="lblarea" runat="server" />
<asp:Label ID="lblcomment" runat="server" />
<asp:LinkButton ID="btnviewarea" runat="server" />
<asp:LinkButton ID="btnviewpublisher" runat="server" />
</asp:Panel>
<asp:LinkButton ID="btnviewall" runat="server" />
