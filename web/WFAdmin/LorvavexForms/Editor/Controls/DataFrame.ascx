<%@ Control Language="C#" AutoEventWireup="false" Inherits="Lorvavex.Forms.UI.DataFrame1" %>
<ul><asp:Repeater ID="rptSources" runat="server"><ItemTemplate><li id="dsStart" runat="server"><asp:CheckBox ID="chkname" runat="server" /> <asp:HyperLink ID="lnkedit" runat="server" /> <asp:LinkButton ID="lnkremove" runat="server" CausesValidation="false" /></li></ItemTemplate></asp:Repeater></ul>
