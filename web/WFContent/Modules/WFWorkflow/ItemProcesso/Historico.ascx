<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.Historico" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<asp:PlaceHolder ID="phsubprocess" runat="server">
<asp:DropDownList ID="ddlSubprocess" runat="server" AutoPostBack="true" />
</asp:PlaceHolder>
<asp:Panel ID="pnlHistorico" runat="server">
<telerik:RadGrid ID="grdHistorico" runat="server" AutoGenerateColumns="false">
<MasterTableView>
<Columns>
<telerik:GridBoundColumn UniqueName="ETAPA" DataField="Etapa" />
<telerik:GridBoundColumn UniqueName="SUBPROCESSO" DataField="SubProcesso" />
<telerik:GridBoundColumn UniqueName="EXECUTOR" DataField="Executor" />
<telerik:GridBoundColumn UniqueName="EXECUCAO" DataField="Execucao" />
<telerik:GridBoundColumn UniqueName="ACAO" DataField="Acao" />
<telerik:GridBoundColumn UniqueName="DESCRICAO" DataField="Descricao" />
<telerik:GridBoundColumn UniqueName="STATUS" DataField="Status" />
</Columns>
</MasterTableView>
</telerik:RadGrid>
<asp:Button ID="btnExport" runat="server" OnClick="btnExport_Click" />
</asp:Panel>
