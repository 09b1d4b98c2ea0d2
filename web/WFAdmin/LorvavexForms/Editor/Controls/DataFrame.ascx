<%@ Control Language="C#" AutoEventWireup="false" Inherits="Lorvavex.Forms.UI.DataFrame1" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<asp:Repeater ID="rptSources" runat="server"><ItemTemplate><div id="dsStart" runat="server"></div><asp:CheckBox ID="chkname" runat="server" /><asp:HyperLink ID="lnkedit" runat="server" /><telerik:IButtonControl ID="lnkremove" runat="server" /></ItemTemplate></asp:Repeater>
