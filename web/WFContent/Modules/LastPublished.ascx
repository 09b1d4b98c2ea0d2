<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.ValdaRex.UI.LastPublished" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<telerik:RadGrid ID="grdpages" runat="server" />
<asp:Panel ID="pnldetail" runat="server" />
<asp:HyperLink ID="lnkpagetitle" runat="server" />
<asp:Label ID="lbltimestamp" runat="server" />
<asp:Label ID="lblareatit" runat="server" />
<asp:Label ID="lblarea" runat="server" />
<asp:Label ID="lblcomment" runat="server" />
<asp:LinkButton ID="btnviewarea" runat="server" />
<asp:LinkButton ID="btnviewpublisher" runat="server" />
<asp:LinkButton ID="btnviewall" runat="server" />
