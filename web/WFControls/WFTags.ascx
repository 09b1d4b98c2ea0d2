<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.ValdaRex.UI.WFTags" %>
<asp:UpdatePanel ID="UpdatePanel1" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
<asp:TextBox ID="txttags" runat="server" />
<asp:ImageButton ID="btnadd" runat="server" />
<asp:ListBox ID="lsttags" runat="server" />
<asp:ImageButton ID="btndel" runat="server" />
