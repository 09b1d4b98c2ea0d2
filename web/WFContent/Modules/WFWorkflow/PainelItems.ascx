<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.WFPainelItems" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<asp:PlaceHolder ID="navigation" runat="server" />
<asp:Button ID="btnGoBack" runat="server" />
<asp:Label ID="lblFilterDescription" runat="server" />
<asp:HiddenField ID="PriorityRefresh" runat="server" />
<telerik:RadGrid ID="grdListagem" runat="server" AutoGenerateColumns="false" AllowMultiRowSelection="true"><MasterTableView><Columns>
<telerik:GridTemplateColumn UniqueName="SELECAO"><ItemTemplate><asp:CheckBox ID="chkSelect" runat="server" /></ItemTemplate></telerik:GridTemplateColumn>
<telerik:GridTemplateColumn UniqueName="HIDDEN"><ItemTemplate><asp:HiddenField ID="hiddenitemid" runat="server" /><asp:HiddenField ID="hiddenetiid" runat="server" /><asp:HiddenField ID="hidItemProcessId" runat="server" /></ItemTemplate></telerik:GridTemplateColumn>
<telerik:GridBoundColumn UniqueName="ITEMID" DataField="ItemWorkflowId" SortExpression="ITEMID" />
<telerik:GridTemplateColumn UniqueName="NOMEITEM" SortExpression="NOMEITEM"><ItemTemplate><asp:HyperLink ID="itemLink" runat="server" /></ItemTemplate></telerik:GridTemplateColumn>
<telerik:GridBoundColumn UniqueName="ETAPA" DataField="StepName" SortExpression="ETAPA" />
<telerik:GridBoundColumn UniqueName="SUBPROCESSNAME" DataField="SubProcessTitle" SortExpression="SUBPROCESSNAME" />
<telerik:GridBoundColumn UniqueName="STATUS" DataField="ItemStatus" SortExpression="STATUS" />
<telerik:GridBoundColumn UniqueName="INICIO" DataField="StartDate" SortExpression="INICIO" />
<telerik:GridTemplateColumn UniqueName="GERADOR"><ItemTemplate><asp:Label ID="lblGerador" runat="server" /></ItemTemplate></telerik:GridTemplateColumn>
<telerik:GridBoundColumn UniqueName="INICIOETAPA" DataField="StepStartDate" SortExpression="INICIOETAPA" />
<telerik:GridTemplateColumn UniqueName="USUARIOVINCULADO"><ItemTemplate><asp:Label ID="lblResponsavel" runat="server" /></ItemTemplate></telerik:GridTemplateColumn>
<telerik:GridBoundColumn UniqueName="ITEMPARAM1" DataField="Param1" SortExpression="ITEMPARAM1" />
<telerik:GridBoundColumn UniqueName="ITEMPARAM2" DataField="Param2" SortExpression="ITEMPARAM2" />
<telerik:GridBoundColumn UniqueName="ITEMPARAM3" DataField="Param3" SortExpression="ITEMPARAM3" />
<telerik:GridBoundColumn UniqueName="ITEMPARAM4" DataField="Param4" SortExpression="ITEMPARAM4" />
<telerik:GridBoundColumn UniqueName="ITEMPARAM5" DataField="Param5" SortExpression="ITEMPARAM5" />
<telerik:GridBoundColumn UniqueName="ITEMPARAM6" DataField="Param6" SortExpression="ITEMPARAM6" />
<telerik:GridBoundColumn UniqueName="ITEMPARAM7" DataField="Param7" SortExpression="ITEMPARAM7" />
<telerik:GridBoundColumn UniqueName="ITEMPARAM8" DataField="Param8" SortExpression="ITEMPARAM8" />
<telerik:GridBoundColumn UniqueName="ITEMPARAM9" DataField="Param9" SortExpression="ITEMPARAM9" />
<telerik:GridBoundColumn UniqueName="ITEMPARAM10" DataField="Param10" SortExpression="ITEMPARAM10" />
<telerik:GridBoundColumn UniqueName="DEADLINEETAPA" DataField="DeadlineEtapaItem" SortExpression="DEADLINEETAPA" />
<telerik:GridBoundColumn UniqueName="DEADLINEPROCESSO" DataField="DeadlineItem" SortExpression="DEADLINEPROCESSO" />
<telerik:GridTemplateColumn UniqueName="SLAETAPA"><ItemTemplate><asp:Panel ID="pnlSLAEtapa" runat="server"><asp:Label ID="lblNomeSLAEtapa" runat="server" /></asp:Panel></ItemTemplate></telerik:GridTemplateColumn>
<telerik:GridTemplateColumn UniqueName="SLAPROCESSO"><ItemTemplate><asp:Panel ID="pnlSLAProcesso" runat="server"><asp:Label ID="lblNomeSLAProc" runat="server" /></asp:Panel></ItemTemplate></telerik:GridTemplateColumn>
<telerik:GridBoundColumn UniqueName="MACROETAPA" DataField="MacroStep" SortExpression="MACROETAPA" />
<telerik:GridTemplateColumn UniqueName="PRIORIDADE"><ItemTemplate><asp:DropDownList ID="ddlPrioridade" runat="server" Visible="false" AutoPostBack="true" OnSelectedIndexChanged="ddlPrioridade_Changed" /></ItemTemplate></telerik:GridTemplateColumn>
</Columns></MasterTableView></telerik:RadGrid>
<asp:HiddenField ID="PostBackHidden" runat="server" />
<asp:PlaceHolder ID="listReassign" runat="server">
<asp:Label ID="lblattribuser" runat="server" />
<wf:UserPicker ID="attribUser" runat="server" />
<asp:Button ID="btnatribuir" runat="server" />
</asp:PlaceHolder>
<asp:PlaceHolder ID="phActions" runat="server">
<asp:Button ID="btndelitems" runat="server" />
<asp:Button ID="btnfinishitems" runat="server" />
<asp:Button ID="btndetach" runat="server" />
</asp:PlaceHolder>
<telerik:RadToolTipManager ID="myTooltipManager" runat="server" />
