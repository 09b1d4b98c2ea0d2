<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.EtapaSla" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<html>
<head runat="server"></head>
<form id="form1" runat="server">
<asp:ScriptManager runat="server" />
<asp:HyperLink ID="lnkadd" runat="server" />
<asp:HyperLink ID="lnkedit" runat="server" />
<asp:HyperLink ID="lnkdelete" runat="server" />
<asp:HyperLink ID="lnkrefresh" runat="server" />
<asp:LinkButton ID="lnkExport" runat="server" />
<asp:ObjectDataSource ID="EtapaSlaODS" runat="server" />
<asp:UpdatePanel ID="updateform" runat="server" />
<telerik:RadGrid ID="grdEtapaSla" runat="server" />
<asp:HiddenField ID="PostBackHidden" runat="server" />
<wf:WindowManager ID="EditWindow" runat="server" />
<telerik:RadWindow ID="EditDialog" runat="server" />
</form>
</html>
