<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.Modules.UI.FileManagement1" %>
<script type="text/javascript">
// Opens an attachment of the item (its download link) in a window of its own.
if (!window.ShowAttachment) window.ShowAttachment = function (url) { window.open(url); };
</script>
<asp:PlaceHolder ID="phmessage" runat="server" />
<asp:DataGrid ID="grdAnexos" runat="server" AutoGenerateColumns="false">
<Columns>
<asp:TemplateColumn><ItemTemplate><asp:ImageButton ID="btnExcluir" runat="server" AlternateText="X" Visible="false" CausesValidation="false" /> <asp:HyperLink ID="lnkAnexo" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:BoundColumn DataField="Descricao" />
<asp:BoundColumn DataField="TipoAnexo" />
<asp:BoundColumn DataField="Origem" />
<asp:BoundColumn DataField="Inclusao" />
</Columns>
</asp:DataGrid>
<asp:Button ID="btnok" runat="server" />
