<%@ Control Language="C#" AutoEventWireup="false" Inherits="SELVILOR.Alvitix.UI.AlvitixData" %>
<asp:Repeater ID="rptSources" runat="server"><ItemTemplate><asp:CheckBox ID="chkname" runat="server" /><asp:HyperLink ID="lnkedit" runat="server" /><asp:LinkButton ID="lnkremove" runat="server" CausesValidation="false" /></ItemTemplate></asp:Repeater>
