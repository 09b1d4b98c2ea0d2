<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.Modules.UI.Deadline1" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<asp:Label ID="lblselect" runat="server" />
<asp:Repeater ID="lstdeadlines" runat="server">
<ItemTemplate><div><asp:HiddenField ID="hiditemid" runat="server" /><asp:Label ID="lbltitle" runat="server" /> <wf:DatePicker ID="dtdeadline" runat="server" /> <asp:RequiredFieldValidator ID="reqDeadline" runat="server" ControlToValidate="dtdeadline" Enabled="false" ValidationGroup="Deadline" /></div></ItemTemplate>
</asp:Repeater>
<asp:Button ID="btnok" runat="server" ValidationGroup="Deadline" />
