<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.ValdaRex.UI.ApprovalComment" %>
<asp:Panel ID="pnlcomment" runat="server" />
<asp:Label ID="lblcomment" runat="server" />
<asp:TextBox ID="txtcomment" runat="server" />
<asp:RequiredFieldValidator ID="reqcomment" runat="server" ControlToValidate="txtcomment" Enabled="false" />
<asp:Button ID="btnOK" runat="server" />
