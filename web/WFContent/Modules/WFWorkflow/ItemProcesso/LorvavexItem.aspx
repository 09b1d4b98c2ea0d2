<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.LorvavexItem" %>
<html>
<head runat="server"></head>
<script type="text/javascript">
// The item's window closes when the code is done with it (the list that opened it is shown again); an attachment opens in a window of its own.
function CloseWindow() { if (window.opener && !window.opener.closed) { try { window.opener.location.reload(); } catch (e) { } } window.close(); }
function ShowAttachment(url, mode) { if (url) window.open(url, 'Attachment'); }
</script>
<form id="form1" runat="server">
<asp:ScriptManager ID="ScriptManager1" runat="server" />
<asp:Literal ID="codigolbl" runat="server" />
<asp:Literal ID="itemidinfo" runat="server" />
<asp:Literal ID="etapalbl" runat="server" />
<asp:Literal ID="etapainfo" runat="server" />
<asp:PlaceHolder ID="phsubprocess" runat="server">
<asp:Label ID="lblSubProcessTitle" runat="server" />
<asp:Label ID="lblSubProcess" runat="server" />
</asp:PlaceHolder>
<asp:LinkButton ID="btnClose" runat="server" />
<asp:Repeater ID="rptTabs" runat="server"><ItemTemplate><asp:LinkButton ID="tabLink" runat="server" /></ItemTemplate></asp:Repeater>
<input type="hidden" id="scrollPos" runat="server" />
<asp:HiddenField ID="hidDecisionClicked" runat="server" />
<asp:Label ID="lblTabTitle" runat="server" />
<div id="lorvavex-itemexec"><asp:PlaceHolder ID="phExec" runat="server" /></div>
<asp:PlaceHolder ID="phDetails" runat="server" />
<asp:LinkButton ID="lnkClose" runat="server" />
<input type="hidden" id="hidSIId" runat="server" />
</form>
</html>
