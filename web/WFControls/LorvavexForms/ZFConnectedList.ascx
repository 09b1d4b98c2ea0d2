<%@ Control Language="C#" AutoEventWireup="false" Inherits="Lorvavex.Forms.UI.ZFConnectedList" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<asp:Panel ID="pnlControl" runat="server">
<asp:TextBox ID="hiddenSelectedValues" runat="server" style="display:none" />
<telerik:RadListBox ID="selLeft" runat="server" />
<telerik:RadListBox ID="selRight" runat="server" />
</asp:Panel>
