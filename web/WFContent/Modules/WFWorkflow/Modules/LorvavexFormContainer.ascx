<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.SelbeRa.WFWorkflow.LorvavexFormContainer" %>
<asp:PlaceHolder ID="plhForms" runat="server" />
