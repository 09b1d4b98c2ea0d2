<%@ Control Language="C#" AutoEventWireup="false" Inherits="Lorvavex.Forms.UI.ZFHTMLControl" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<asp:Panel ID="pnlControl" runat="server">
<asp:TextBox ID="hiddenText" runat="server" style="display:none" />
<asp:Panel ID="pnlCttView" runat="server"><asp:Label ID="lblTextView" runat="server" /></asp:Panel>
<asp:Panel ID="pnlMsgBoardTop" runat="server"><asp:Label ID="lblContentTop" runat="server" /></asp:Panel>
<telerik:RadEditor ID="edtControl" runat="server" />
<asp:Panel ID="pnlMsgBoardBottom" runat="server"><asp:Label ID="lblContentBottom" runat="server" /></asp:Panel>
</asp:Panel>
