<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.Anexos1" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<asp:LinkButton ID="lnkArquivos" runat="server" />
<asp:Panel ID="pnlAnexos" runat="server">
<asp:Button ID="btnDownload" runat="server" />
<telerik:RadGrid ID="grdanexos" runat="server" AutoGenerateColumns="false" AllowMultiRowSelection="true">
<MasterTableView>
<Columns>
<telerik:GridTemplateColumn UniqueName="ATTSELECTION" />
<telerik:GridTemplateColumn UniqueName="EDITITEM"><ItemTemplate><asp:ImageButton ID="btnedit" runat="server" /><asp:HiddenField ID="hidAttId" runat="server" /></ItemTemplate></telerik:GridTemplateColumn>
<telerik:GridTemplateColumn UniqueName="DELETEITEM"><ItemTemplate><asp:ImageButton ID="btndelete" runat="server" /></ItemTemplate></telerik:GridTemplateColumn>
<telerik:GridTemplateColumn UniqueName="ITEMICON"><ItemTemplate><asp:HyperLink ID="lnkview" runat="server" /></ItemTemplate></telerik:GridTemplateColumn>
<telerik:GridBoundColumn UniqueName="NOME" DataField="Nome" />
<telerik:GridBoundColumn UniqueName="DESCRICAO" DataField="Descricao" />
<telerik:GridBoundColumn UniqueName="GERADOR" DataField="Gerador" />
<telerik:GridBoundColumn UniqueName="GERACAO" DataField="Geracao" />
<telerik:GridBoundColumn UniqueName="SUBPROCESSTITLE" DataField="SubprocessTitle" />
<telerik:GridTemplateColumn UniqueName="ITEMHISTORY"><ItemTemplate><asp:ImageButton ID="btnhistory" runat="server" /><asp:Label ID="lblCounter" runat="server" /></ItemTemplate></telerik:GridTemplateColumn>
<telerik:GridBoundColumn UniqueName="ITEMTYPE" DataField="Tipo" />
</Columns>
</MasterTableView>
</telerik:RadGrid>
</asp:Panel>
<asp:Panel ID="pnlFileUpload" runat="server" Visible="false">
<asp:Label ID="lbldescricao" runat="server" AssociatedControlID="txtdescricao" />
<asp:TextBox ID="txtdescricao" runat="server" />
<asp:Label ID="lblarquivo" runat="server" AssociatedControlID="uplArquivo" />
<asp:FileUpload ID="uplArquivo" runat="server" />
<asp:Label ID="lblacesso" runat="server" />
<wf:AccessList ID="listaacesso" runat="server" />
<asp:Button ID="btnok" runat="server" />
<asp:Button ID="btncancel" runat="server" />
</asp:Panel>
