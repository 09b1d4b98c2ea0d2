<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.SelbeRa.UI.FormsReturn" %>
<asp:Label ID="lblTitle" runat="server" />
<asp:Label ID="lblText" runat="server" />
