<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.PendenciesOverTime" %>
<asp:HyperLink ID="lnkOverdue" runat="server" />
<asp:HyperLink ID="lnkDueToday" runat="server" />
<asp:HyperLink ID="lnkDueWeek" runat="server" />
<asp:HyperLink ID="lnkDueMonth" runat="server" />
<asp:HyperLink ID="lnkMine" runat="server" />
<asp:HyperLink ID="lnkPendingOverWeek" runat="server" />
