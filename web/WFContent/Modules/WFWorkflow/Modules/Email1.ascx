<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.Modules.UI.Email1" %>
<%@ Register TagPrefix="wfs" Namespace="DrataVia.WFWorkflow.Services.UI" Assembly="DrataVia.WFWorkflow.Services" %>
<asp:Label ID="lbltitulo" runat="server" />
<asp:Panel ID="pnldestination" runat="server" />
<asp:Label ID="lbltitdest" runat="server" />
<asp:Label ID="lbldest" runat="server" />
<asp:TextBox ID="txtdestinatarios" runat="server" />
<asp:Label ID="lblTitDestCopy" runat="server" />
<asp:Label ID="lblDestCopy" runat="server" />
<asp:TextBox ID="txtDestinatariosCopy" runat="server" />
<asp:Label ID="lblTitDestHiddenCopy" runat="server" />
<asp:Label ID="lblDestHiddenCopy" runat="server" />
<asp:TextBox ID="txtDestinatariosHiddenCopy" runat="server" />
<asp:Panel ID="pnlMensagem" runat="server" />
<asp:Label ID="lblmensagem" runat="server" />
<wfs:LorvavexHTMLEditor ID="HTMLContent" runat="server" />
<asp:Button ID="btnok" runat="server" />
