<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.Modules.UI.Texto1" %>
<asp:PlaceHolder ID="phmessage" runat="server" />
<asp:LinkButton ID="lnkExec" runat="server" />
<asp:Button ID="btnok" runat="server" />
