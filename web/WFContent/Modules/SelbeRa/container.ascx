<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.SelbeRa.UI.FormContainer" %>
<asp:PlaceHolder ID="plhForms" runat="server" />
