<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.Pendencies" %>
<div class="pendencies pendencies-mine">
<asp:HyperLink ID="lnkMine" runat="server" CssClass="pendencies-title" />
<div class="pendencies-bar">
<asp:Repeater ID="rptMine" runat="server"><ItemTemplate><div id="item" runat="server" class="pendencies-sla"><asp:HyperLink ID="lnkSLA" runat="server" /></div></ItemTemplate></asp:Repeater>
</div>
<asp:HyperLink ID="linkMine2" runat="server" CssClass="pendencies-showall" />
</div>
<div class="pendencies pendencies-group">
<asp:HyperLink ID="lnkGroup" runat="server" CssClass="pendencies-title" />
<div class="pendencies-bar">
<asp:Repeater ID="rptGroup" runat="server"><ItemTemplate><div id="item" runat="server" class="pendencies-sla"><asp:HyperLink ID="lnkSLA" runat="server" /></div></ItemTemplate></asp:Repeater>
</div>
<asp:HyperLink ID="lnkGroup2" runat="server" CssClass="pendencies-showall" />
</div>
