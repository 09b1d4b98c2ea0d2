<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.WFPainelTiles" %>
<%@ Register TagPrefix="uc" TagName="WFPainelItems" Src="~/WFContent/Modules/WFWorkflow/PainelItems.ascx" %>
<asp:PlaceHolder ID="phProcesses" runat="server">
<div class="tiles-section tiles-processes">
<h3 class="tiles-title"><asp:Literal ID="litprocesses" runat="server" /> (<asp:Literal ID="litProcessCount" runat="server" />)</h3>
<asp:Repeater ID="rptProcesses" runat="server"><ItemTemplate>
<asp:LinkButton ID="lnkProcess" runat="server" CommandArgument='<%# Eval("Id") %>' OnClick="Process_Click" CssClass='<%# "tile tile-process " + Eval("IsSelected") + " " + Eval("IsStopped") + " " + Eval("ViewMode") %>' ToolTip='<%# Eval("StoppedTitle") %>'>
<span class="tile-watermark"><%# Eval("Watermark") %></span>
<span class="tile-name"><%# Eval("Name") %></span>
<span class="tile-count"><b><%# Eval("ItemsCount") %></b> <%# Eval("ItemsCountMsg") %></span>
<span class="tile-count"><b><%# Eval("PendenciesCount") %></b> <%# Eval("PendenciesCountMsg") %></span>
<span class="tile-sla"><b><%# Eval("SLAPCT") %>%</b> <%# Eval("SLAMsg") %></span>
<span class="tile-user"><%# Eval("MostPendenciesMsg") %> <%# Eval("MostPendenciesUser") %></span>
<span class="tile-date"><%# Eval("LastCreatedMsg") %> <%# Eval("LastCreated") %></span>
</asp:LinkButton>
</ItemTemplate></asp:Repeater>
</div>
</asp:PlaceHolder>
<asp:PlaceHolder ID="phProcessSLA" runat="server">
<div class="tiles-section tiles-process-sla">
<h3 class="tiles-title"><asp:Literal ID="litslaproc" runat="server" /></h3>
<asp:Repeater ID="rptSLAProc" runat="server"><ItemTemplate>
<asp:LinkButton ID="lnkSLAProcess" runat="server" CommandArgument='<%# Eval("Id") %>' OnClick="SLAProcess_Click" CssClass='<%# "tile tile-sla " + Eval("IsSelected") %>' style='<%# "background-color:" + Eval("Color") + ";color:" + Eval("FontColor") %>'>
<span class="tile-watermark"><%# Eval("Watermark") %></span>
<span class="tile-name"><%# Eval("Name") %></span>
<span class="tile-sla"><b><%# Eval("SLAPCT") %>%</b></span>
<span class="tile-count"><b><%# Eval("ItemsCount") %></b> <%# Eval("ItemsCountMsg") %></span>
<span class="tile-count"><b><%# Eval("PendenciesCount") %></b> <%# Eval("PendenciesCountMsg") %></span>
</asp:LinkButton>
</ItemTemplate></asp:Repeater>
</div>
</asp:PlaceHolder>
<asp:PlaceHolder ID="phSteps" runat="server">
<div class="tiles-section tiles-steps">
<h3 class="tiles-title"><asp:Literal ID="lbletapa" runat="server" /></h3>
<asp:Repeater ID="rptSteps" runat="server"><ItemTemplate>
<asp:LinkButton ID="lnkStep" runat="server" CommandArgument='<%# Eval("Id") %>' OnClick="Step_Click" CssClass='<%# "tile tile-step " + Eval("IsSelected") %>'>
<span class="tile-watermark"><%# Eval("Watermark") %></span>
<span class="tile-name"><%# Eval("Name") %></span>
<span class="tile-count"><b><%# Eval("ItemsCount") %></b> <%# Eval("ItemsCountMsg") %></span>
<span class="tile-count"><b><%# Eval("PendenciesCount") %></b> <%# Eval("PendenciesMsg") %></span>
<span class="tile-sla"><b><%# Eval("SLAPCT") %>%</b> <%# Eval("SLAMsg") %></span>
<span class="tile-user"><%# Eval("MostPendenciesMsg") %> <%# Eval("MostPendenciesUser") %></span>
<span class="tile-date"><%# Eval("LastStartMsg") %> <%# Eval("LastStart") %></span>
</asp:LinkButton>
</ItemTemplate></asp:Repeater>
</div>
</asp:PlaceHolder>
<asp:PlaceHolder ID="phStepsSLA" runat="server">
<div class="tiles-section tiles-step-sla">
<h3 class="tiles-title"><asp:Literal ID="lblslaetapa" runat="server" /></h3>
<asp:Repeater ID="rptSLAStep" runat="server"><ItemTemplate>
<asp:LinkButton ID="lnkSLAStep" runat="server" CommandArgument='<%# Eval("Id") %>' OnClick="SLAStep_Click" CssClass='<%# "tile tile-sla " + Eval("IsSelected") %>' style='<%# "background-color:" + Eval("Color") + ";color:" + Eval("FontColor") %>'>
<span class="tile-watermark"><%# Eval("Watermark") %></span>
<span class="tile-name"><%# Eval("Name") %></span>
<span class="tile-sla"><b><%# Eval("SLAPCT") %>%</b></span>
<span class="tile-count"><b><%# Eval("PendenciesCount") %></b> <%# Eval("PendenciesCountMsg") %></span>
</asp:LinkButton>
</ItemTemplate></asp:Repeater>
</div>
</asp:PlaceHolder>
<asp:PlaceHolder ID="phUserProductivity" runat="server">
<div class="tiles-section tiles-users">
<h3 class="tiles-title"><asp:Literal ID="lblprodutividadeusuarios" runat="server" /></h3>
<div class="tiles-legend"><span title="<asp:Literal ID="tooltipAttached" runat="server" />" class="legend-attached"><asp:Literal ID="tooltipAttachedLbl" runat="server" /></span>
<span title="<asp:Literal ID="tooltipUnbound" runat="server" />" class="legend-unbound"><asp:Literal ID="tooltipUnboundLbl" runat="server" /></span></div>
<asp:Repeater ID="rptUsers" runat="server"><ItemTemplate>
<asp:LinkButton ID="lnkUser" runat="server" CommandArgument='<%# Eval("Id") %>' OnClick="User_Click" CssClass='<%# "tile tile-user " + Eval("IsSelected") %>'>
<span class="tile-watermark"><%# Eval("Watermark") %></span>
<span class="tile-avatar" style='<%# string.IsNullOrEmpty((string)Eval("Avatar")) ? "" : "background-image:url(" + Eval("Avatar") + ")" %>'></span>
<span class="tile-name"><%# Eval("Name") %></span>
<span class="tile-count"><b><%# Eval("PendenciesCount") %></b> <%# Eval("PendenciesCountMsg") %></span>
<span class="tile-bar"><span class="tile-bar-attached" style='<%# "width:" + Eval("PCTAttached") + "%" %>' title='<%# Eval("AttachedCountMsg") %>'><%# Eval("AttachedCount") %></span><span class="tile-bar-unbound" title='<%# Eval("NonAttachedCountMsg") %>'><%# Eval("NonAttachedCount") %></span></span>
<span class="tile-count"><b><%# Eval("StepCount") %></b> <%# Eval("StepCountMsg") %></span>
</asp:LinkButton>
</ItemTemplate></asp:Repeater>
</div>
</asp:PlaceHolder>
<asp:PlaceHolder ID="phFilter" runat="server">
<asp:Panel ID="pnlFilter" runat="server" CssClass="tiles-filter" DefaultButton="btnsearch">
<asp:TextBox ID="txtSearchText" runat="server" AutoPostBack="true" />
<asp:Button ID="btnsearch" runat="server" Text="&#128269;" />
</asp:Panel>
</asp:PlaceHolder>
<uc:WFPainelItems ID="WFPainelItems" runat="server" />
