<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.ProcessDesignerLegacy" %>
<asp:Literal ID="msgTitle" runat="server" />
<asp:Literal ID="msg" runat="server" />
