<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.WFEstatistica" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<div class="statistics-period">
<asp:Label ID="lblPeriod" runat="server" AssociatedControlID="ddlPeriod" /> <asp:DropDownList ID="ddlPeriod" runat="server" AutoPostBack="true" />
<asp:Literal ID="lblDtInterval" runat="server" />
<asp:Panel ID="pnCustomPeriod" runat="server" CssClass="statistics-custom">
<asp:Label ID="lblDtSearch" runat="server" /> <wf:DatePicker ID="datefrom" runat="server" /> <asp:Label ID="lblto" runat="server" /> <wf:DatePicker ID="dateto" runat="server" />
<asp:Button ID="btnsearch" runat="server" />
</asp:Panel>
</div>
<h2 id="h2proc" runat="server"><asp:Literal ID="lblprocesses" runat="server" /></h2>
<asp:Repeater ID="rptProcesses" runat="server"><ItemTemplate>
<asp:LinkButton ID="lnkProcess" runat="server" CommandArgument='<%# Eval("Id") %>' OnClick="Process_Click" CssClass='<%# "tile tile-process " + Eval("IsSelected") %>'>
<span class="tile-watermark"><%# Eval("Watermark") %></span>
<span class="tile-name"><%# Eval("Name") %></span>
<span class="tile-line"><%# Eval("ItemsCount") %></span>
<span class="tile-line"><%# Eval("Average") %></span>
<span class="tile-sla"><%# Eval("SLA") %></span>
<span class="tile-line"><%# Eval("UserName") %></span>
<span class="tile-line"><%# Eval("Last") %></span>
</asp:LinkButton>
</ItemTemplate></asp:Repeater>
<h2 id="h2slaproc" runat="server"><asp:Literal ID="lblslaproc" runat="server" /></h2>
<asp:Repeater ID="rptSLAProc" runat="server"><ItemTemplate>
<div class="tile tile-sla" style='<%# "background-color:" + Eval("Color") + ";color:" + Eval("FontColor") %>'>
<span class="tile-watermark"><%# Eval("Watermark") %></span>
<span class="tile-name"><%# Eval("Name") %></span>
<span class="tile-line"><%# Eval("Count") %></span>
<span class="tile-line"><%# Eval("Percentual") %></span>
</div>
</ItemTemplate></asp:Repeater>
<h2 id="h2etapas" runat="server"><asp:Literal ID="lbletapa" runat="server" /></h2>
<asp:Repeater ID="rptStages" runat="server"><ItemTemplate>
<asp:LinkButton ID="lnkStage" runat="server" CommandArgument='<%# Eval("Id") %>' OnClick="Stage_Click" CssClass='<%# "tile tile-step " + Eval("IsSelected") %>'>
<span class="tile-watermark"><%# Eval("Watermark") %></span>
<span class="tile-name"><%# Eval("Name") %></span>
<span class="tile-line"><%# Eval("ItemsCount") %></span>
<span class="tile-line"><%# Eval("Average") %></span>
<span class="tile-sla"><%# Eval("SLA") %></span>
<span class="tile-line"><%# Eval("UserName") %></span>
<span class="tile-line"><%# Eval("Last") %></span>
</asp:LinkButton>
</ItemTemplate></asp:Repeater>
<h2 id="h2slaletapa" runat="server"><asp:Literal ID="lblslaetapa" runat="server" /></h2>
<asp:Repeater ID="rptSLAStage" runat="server"><ItemTemplate>
<div class="tile tile-sla" style='<%# "background-color:" + Eval("Color") + ";color:" + Eval("FontColor") %>'>
<span class="tile-watermark"><%# Eval("Watermark") %></span>
<span class="tile-name"><%# Eval("Name") %></span>
<span class="tile-line"><%# Eval("Count") %></span>
<span class="tile-line"><%# Eval("Percentual") %></span>
</div>
</ItemTemplate></asp:Repeater>
<h2 id="h2produtividadeusuarios" runat="server"><asp:Literal ID="lblprodutividadeusuarios" runat="server" /></h2>
<asp:Repeater ID="rptUsers" runat="server"><ItemTemplate>
<div class="tile tile-user">
<span class="tile-watermark"><%# Eval("Watermark") %></span>
<span class="tile-name"><%# Eval("Name") %></span>
<span class="tile-line"><%# Eval("ItemsCount") %></span>
<span class="tile-line"><%# Eval("Average") %></span>
<span class="tile-sla"><%# Eval("SLA") %></span>
<span class="tile-line"><%# Eval("Last") %></span>
</div>
</ItemTemplate></asp:Repeater>
