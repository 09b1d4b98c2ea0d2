<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.Decisoes" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<asp:Panel ID="pnlDecisoes" runat="server">
<asp:Panel ID="pnlMensagem" runat="server">
<asp:PlaceHolder ID="phMensagem" runat="server" />
</asp:Panel>
<asp:Repeater ID="lstdecisoes" runat="server"><ItemTemplate><asp:Button ID="btndecisao" runat="server" /></ItemTemplate></asp:Repeater>
</asp:Panel>
<asp:Panel ID="pnlDelegar" runat="server" Visible="false">
<asp:Label ID="lbldelegar" runat="server" />
<asp:DropDownList ID="lstdelegar" runat="server" />
<wf:UserPicker ID="userPkr" runat="server" />
<asp:Button ID="btndelegar" runat="server" />
</asp:Panel>
