<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.ProcessosFavoritos1" %>
<html>
<head id="Head1" runat="server"><script type="text/javascript" src="../../../WFResources/Themes/js/wf-admin.js"></script>
<script type="text/javascript">
// The favourites' dialog, saved or cancelled: it closes and the list that opened it refreshes (its window's close handler).
function CloseWindow() { CancelEdit(); }
</script></head>
<form id="form1" runat="server">
<asp:Label ID="lbltitle" runat="server" />
<asp:Repeater ID="rptFavoritos" runat="server">
<ItemTemplate><div><asp:HiddenField ID="hdfID" runat="server" /><asp:CheckBox ID="chkFavorito" runat="server" /> <asp:Label ID="lblText" runat="server" /></div></ItemTemplate>
</asp:Repeater>
<asp:Button ID="btnsalvar" runat="server" />
<input type="button" id="btncancel" runat="server" onclick="CancelEdit();" />
</form>
</html>
