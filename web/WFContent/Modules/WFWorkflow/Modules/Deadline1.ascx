<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.Modules.UI.Deadline1" %>
<asp:Label ID="lblselect" runat="server" />
<asp:Repeater ID="lstdeadlines" runat="server" />
<asp:Button ID="btnok" runat="server" />
