<%@ Control Language="C#" AutoEventWireup="false" Inherits="Lorvavex.Forms.UI.LorvavexReportChart" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<asp:Repeater ID="rptCards" runat="server"><ItemTemplate><asp:Panel ID="pnlCard" runat="server" /><asp:Label ID="lblTitle" runat="server" /><asp:Label ID="lblGroupName" runat="server" /><asp:Label ID="lblValue" runat="server" /></ItemTemplate></asp:Repeater>
<asp:Panel ID="pnlTable" runat="server" />
<asp:Repeater ID="rptTable" runat="server"><ItemTemplate><asp:Label ID="lblTitle" runat="server" /><asp:Label ID="lblName" runat="server" /><asp:Label ID="lblValue" runat="server" /><asp:Label ID="lblGroupName" runat="server" /></ItemTemplate></asp:Repeater>
<asp:Panel ID="pnlChart" runat="server" />
<telerik:RadHtmlChart ID="chtReport" runat="server" />
