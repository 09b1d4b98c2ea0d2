<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.SelbeRa.UI.DataFrame1" %>
<asp:Repeater ID="rptSources" runat="server" />
