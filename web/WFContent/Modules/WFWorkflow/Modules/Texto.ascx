<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.Modules.UI.Texto1" %>
<script type="text/javascript">
// An alert step: its message is shown, then the step goes on (its link posts back).
function ConfirmExecute(message, target) { alert(message); __doPostBack(target, ''); }
</script>
<asp:PlaceHolder ID="phmessage" runat="server" />
<asp:LinkButton ID="lnkExec" runat="server" />
<asp:Button ID="btnok" runat="server" />
