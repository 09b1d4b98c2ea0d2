<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.WFPainelSumario" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<asp:Panel ID="pnProcessos" runat="server" CssClass="panel-processes">
<asp:Label ID="lblProcessos" runat="server" CssClass="panel-title" />
<asp:Repeater ID="rptProcessos" runat="server">
<HeaderTemplate><table class="panel-processes-list"></HeaderTemplate>
<ItemTemplate><tr class="panel-process">
<td class="panel-process-name"><asp:LinkButton ID="lnkProcess" runat="server" CommandName="GetProcess" CommandArgument='<%# Eval("ProcessId") %>' /></td>
<td class="panel-process-bar"><div id="divChartProcess" runat="server" style="display:inline-block" /><div id="divChartProcessComplement" runat="server" style="display:inline-block" /><div id="divChartProcessValue" runat="server" style="display:inline-block" class="panel-process-total" /></td>
</tr></ItemTemplate>
<FooterTemplate></table></FooterTemplate>
</asp:Repeater>
<asp:Panel ID="pnlPagerProcessos" runat="server" CssClass="panel-pager">
<wf:WebPaging ID="LeftWebPager" runat="server" />
<asp:Label ID="lblLeftTotalPages" runat="server" />
</asp:Panel>
</asp:Panel>
<asp:Panel ID="pnCharts" runat="server" CssClass="panel-charts">
<asp:HiddenField ID="updValue" runat="server" />
<asp:LinkButton ID="updateButton" runat="server" style="display:none" />
<asp:Label ID="lblSLA" runat="server" />
<telerik:RadHtmlChart ID="chtProcessos" runat="server" />
<telerik:RadHtmlChart ID="chtEtapas" runat="server" />
</asp:Panel>
<asp:Panel ID="pnProdutividade" runat="server" CssClass="panel-productivity">
<asp:Label ID="lblProductivity" runat="server" />
<asp:Repeater ID="rptProdutividade" runat="server">
<HeaderTemplate><table class="panel-users"></HeaderTemplate>
<ItemTemplate><tr class="panel-user">
<td class="panel-user-name"><asp:LinkButton ID="lnkUser" runat="server" CommandName="GetProductivity" CommandArgument='<%# Eval("UserId") %>'><%# Eval("UserName") %></asp:LinkButton></td>
<td class="panel-user-bar"><div style='width:<%# CalcProductivityBarWidth((int)Eval("ItemCount")) %>'>
<asp:LinkButton ID="lnkUserAtt" runat="server" CommandName="GetProductivityAtt" CommandArgument='<%# Eval("UserId") %>' CssClass="panel-user-attached"><%# Eval("AttachedCount") %></asp:LinkButton>
<asp:LinkButton ID="lnkUserNAtt" runat="server" CommandName="GetProductivityNAtt" CommandArgument='<%# Eval("UserId") %>' CssClass="panel-user-notattached"><%# (int)Eval("ItemCount") - (int)Eval("AttachedCount") %></asp:LinkButton>
</div></td>
<td class="panel-user-total"><%# Eval("ItemCount") %></td>
</tr></ItemTemplate>
<FooterTemplate></table></FooterTemplate>
</asp:Repeater>
<asp:Panel ID="pnlPagerProdutividade" runat="server" CssClass="panel-pager">
<wf:WebPaging ID="RightWebPager" runat="server" />
<asp:Label ID="lblRightTotalPages" runat="server" />
</asp:Panel>
</asp:Panel>
