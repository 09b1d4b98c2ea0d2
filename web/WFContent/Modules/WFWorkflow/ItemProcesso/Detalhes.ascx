<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.Detalhes" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<asp:Label ID="lblNametit" runat="server" />
<asp:Label ID="lblName" runat="server" />
<asp:Label ID="lblprioridadetit" runat="server" />
<asp:Label ID="lblprioridade" runat="server" />
<asp:Label ID="lblstatustit" runat="server" />
<asp:Label ID="lblstatus" runat="server" />
<asp:Label ID="lblCreatedByTitle" runat="server" />
<asp:Label ID="lblCreatedBy" runat="server" />
<asp:Label ID="lblItemWorkflowCreatedDateTitle" runat="server" />
<asp:Label ID="lblItemWorkflowCreatedDate" runat="server" />
<div id="processStart" runat="server">
<asp:Label ID="lblItemProcessCreatedDateTitle" runat="server" />
<asp:Label ID="lblItemProcessCreatedDate" runat="server" />
</div>
<asp:Panel ID="slaStatus" runat="server">
<asp:Label ID="lblProcessSLAStatusTitle" runat="server" />
<asp:Label ID="lblProcessSLAStatus" runat="server" />
</asp:Panel>
<div id="stepDeadline" runat="server">
<asp:Label ID="lblstepDeadlinetitle" runat="server" />
<asp:Label ID="lblstepDeadline" runat="server" />
</div>
<div id="processDeadline" runat="server">
<asp:Label ID="lblProcessDeadLinetitle" runat="server" />
<asp:Label ID="lblProcessDeadLine" runat="server" />
</div>
<div id="itemState" runat="server">
<asp:Label ID="lblItemState" runat="server" />
<asp:Label ID="lblfinalizado" runat="server" />
</div>
<asp:Panel ID="pnlmanagestep" runat="server">
<asp:Label ID="lblattribuser" runat="server" />
<wf:UserPicker ID="attribUser" runat="server" />
<asp:Button ID="btnatribuir" runat="server" />
<asp:Button ID="btnDesvincular" runat="server" />
</asp:Panel>
<asp:Panel ID="pnlmanageprocess" runat="server">
<asp:Panel ID="pnlmoveitem" runat="server">
<asp:Label ID="lblmoveitem" runat="server" />
<asp:DropDownList ID="lstetapas" runat="server" />
<asp:DropDownList ID="lstSubprocessos" runat="server" />
<asp:Button ID="btnmover" runat="server" />
</asp:Panel>
<asp:Label ID="lblobserv" runat="server" />
<wf:RolePicker ID="observerRole" runat="server" />
<asp:Button ID="btnobserv" runat="server" />
<asp:Button ID="btnclearobserv" runat="server" />
</asp:Panel>
<telerik:RadGrid ID="grdEtapaItem" runat="server" AutoGenerateColumns="false">
<MasterTableView>
<Columns>
<telerik:GridBoundColumn UniqueName="NOMEPROCESSO" DataField="NomeProcesso" />
<telerik:GridTemplateColumn UniqueName="NOMEETAPA"><ItemTemplate><asp:Label ID="lblNomeEtapa" runat="server" /><asp:LinkButton ID="lnkEtapa" runat="server" /></ItemTemplate></telerik:GridTemplateColumn>
<telerik:GridTemplateColumn UniqueName="SUBPROCESS"><ItemTemplate><asp:Label ID="lblNomeSubprocesso" runat="server" /></ItemTemplate></telerik:GridTemplateColumn>
<telerik:GridBoundColumn UniqueName="GESTOR" DataField="Gestores" />
<telerik:GridBoundColumn UniqueName="INICIO" DataField="Inicio" />
<telerik:GridTemplateColumn UniqueName="RESPONSAVEL"><ItemTemplate><asp:Label ID="lblResponsavel" runat="server" /></ItemTemplate></telerik:GridTemplateColumn>
<telerik:GridTemplateColumn UniqueName="STEPSLA"><ItemTemplate><div id="divCorEtapa" runat="server" style="display:inline-block;width:10px;height:10px"></div> <asp:Label ID="lblNomeSLAEtapa" runat="server" /></ItemTemplate></telerik:GridTemplateColumn>
<telerik:GridTemplateColumn UniqueName="EXCLUSAO"><ItemTemplate><asp:ImageButton ID="btndeletapaitem" runat="server" /></ItemTemplate></telerik:GridTemplateColumn>
</Columns>
</MasterTableView>
</telerik:RadGrid>
<asp:Panel ID="pnlUserAttach" runat="server">
<asp:Button ID="btnDesvinculaUser" runat="server" />
</asp:Panel>
<telerik:RadToolTipManager ID="myTooltipManager" runat="server" />
