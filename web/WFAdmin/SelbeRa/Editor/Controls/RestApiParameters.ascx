<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.SelbeRa.UI.RestApiParameters" %>
<asp:Literal ID="litParameters" runat="server" />
<asp:Literal ID="litNewParam" runat="server" />
<asp:Button ID="btnAdd" runat="server" />
<asp:Literal ID="litName" runat="server" />
<asp:Literal ID="litValue" runat="server" />
<asp:Literal ID="litTestValue" runat="server" />
<asp:Repeater ID="rptItems" runat="server" />
