<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.Pendencies" %>
<asp:HyperLink ID="lnkMine" runat="server" />
<asp:Repeater ID="rptMine" runat="server" />
<asp:HyperLink ID="linkMine2" runat="server" />
<asp:HyperLink ID="lnkGroup" runat="server" />
<asp:Repeater ID="rptGroup" runat="server" />
<asp:HyperLink ID="lnkGroup2" runat="server" />
