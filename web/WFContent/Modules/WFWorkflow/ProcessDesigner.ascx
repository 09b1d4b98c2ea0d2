<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.ProcessDesigner" %>
<asp:Literal ID="litTranslation" runat="server" />
