<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.ValdaRex.Controls.Container" %>
<!-- wfcontainer(Simples) -->
<div class="wfcontainer"><asp:PlaceHolder ID="WFContent" runat="server" /></div>
