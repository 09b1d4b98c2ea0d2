<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.ValdaRex.Controls.Container" %>
<!-- wfcontainer(Com título) -->
<div class="wfcontainer">
  <h3 id="WFTitle" class="wfcontainer-title" runat="server"></h3>
  <asp:PlaceHolder ID="WFContent" runat="server" />
</div>
