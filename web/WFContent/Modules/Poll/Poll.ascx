<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.ValdaRex.BaseModules.UI.Poll1" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<asp:Panel ID="pnlvote" runat="server" />
<asp:Image ID="imgtitle" runat="server" />
<asp:Label ID="lbltitle" runat="server" />
<asp:PlaceHolder ID="phanswers" runat="server" />
<asp:Button ID="btnVote" runat="server" />
<asp:Panel ID="pnlresult" runat="server" />
<asp:Label ID="lblmessage" runat="server" />
<asp:LinkButton ID="btnshowresults" runat="server" />
<telerik:RadHtmlChart ID="chtResultado" runat="server" />
<asp:PlaceHolder ID="phresult" runat="server" />
