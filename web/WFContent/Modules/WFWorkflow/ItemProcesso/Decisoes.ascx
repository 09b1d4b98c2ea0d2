<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.Decisoes" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<asp:Panel ID="pnlDecisoes" runat="server" />
<asp:Panel ID="pnlMensagem" runat="server" />
<asp:PlaceHolder ID="phMensagem" runat="server" />
<asp:Repeater ID="lstdecisoes" runat="server" />
<asp:Panel ID="pnlDelegar" runat="server" />
<asp:Label ID="lbldelegar" runat="server" />
<asp:DropDownList ID="lstdelegar" runat="server" />
<wf:UserPicker ID="userPkr" runat="server" />
<asp:Button ID="btndelegar" runat="server" />
