<%@ Control Language="C#" AutoEventWireup="false" Inherits="Lorvavex.Forms.UI.ZFCheckBoxList" %>
<asp:Panel ID="pnlControl" runat="server" />
<asp:TextBox ID="hiddenSelectedValues" runat="server" />
<asp:CheckBoxList ID="chkList" runat="server" />
