<%@ Control Language="C#" AutoEventWireup="false" Inherits="Lorvavex.Forms.UI.LorvavexForm" %>
<%@ Register TagPrefix="lfe" Namespace="Lorvavex.Forms.Engine.ServerControls" Assembly="Lorvavex.Forms.Engine" %>
<lfe:FormLoader ID="LorvavexFormContainer" runat="server" />
<asp:PlaceHolder ID="phActions" runat="server" />
<asp:Panel ID="pnlClose" runat="server" Visible="false">
<asp:Label ID="lblClose" runat="server" />
<asp:Button ID="btnClose" runat="server" />
</asp:Panel>
