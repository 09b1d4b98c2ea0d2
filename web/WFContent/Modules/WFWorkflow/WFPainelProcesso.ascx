<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.WFPainelProcesso" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<asp:Label ID="lblTitle" runat="server" CssClass="panel-title" />
<asp:Panel ID="pnlEtapas" runat="server" CssClass="panel-steps">
<asp:Repeater ID="rptItemsProcess" runat="server">
<HeaderTemplate><table class="panel-steps-list"></HeaderTemplate>
<ItemTemplate><tr class="panel-step">
<td class="panel-step-name"><%# Eval("StepName") %></td>
<td class="panel-step-total"><asp:LinkButton ID="lnkDetalhes" runat="server" CommandArgument='<%# Eval("StepId") %>' OnClick="Etapa_Click" /></td>
<td class="panel-step-bar"><div style='width:<%# Eval("ItemWidth") %>%'>
<asp:Repeater ID="rptStepSLAs" runat="server"><ItemTemplate><asp:LinkButton ID="lnkStepSla" runat="server" CssClass="panel-sla" CommandArgument='<%# Eval("SLACommand") %>' OnClick="EtapaSla_Click" ToolTip='<%# Eval("SLAChartTooltip") %>' style='<%# "display:inline-block;width:" + Eval("SLAWidth") + "%;background-color:" + Eval("SLAColor") %>'><%# Eval("ItemCount") %></asp:LinkButton></ItemTemplate></asp:Repeater>
</div></td>
</tr></ItemTemplate>
<FooterTemplate></table></FooterTemplate>
</asp:Repeater>
<asp:Panel ID="pnlPagerEtapas" runat="server" CssClass="panel-pager">
<wf:WebPaging ID="etapasPager" runat="server" />
<asp:Label ID="etapasTotalPages" runat="server" />
</asp:Panel>
</asp:Panel>
<asp:Panel ID="pnCharts" runat="server" CssClass="panel-charts">
<asp:HiddenField ID="updValue" runat="server" />
<asp:LinkButton ID="updateButton" runat="server" style="display:none" />
<asp:Label ID="lblSla" runat="server" />
<telerik:RadHtmlChart ID="chtSLAProcessos" runat="server" />
<telerik:RadHtmlChart ID="chtSLAEtapas" runat="server" />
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
