<%@ Control Language="C#" AutoEventWireup="false" Inherits="Lorvavex.Forms.UI.ZFCheckBoxList" %>
<asp:Panel ID="pnlControl" runat="server">
<asp:TextBox ID="hiddenSelectedValues" runat="server" style="display:none" />
<asp:CheckBoxList ID="chkList" runat="server" AutoPostBack="true" />
</asp:Panel>
