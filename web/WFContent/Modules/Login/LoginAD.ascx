<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.ValdaRex.BaseModules.UI.LoginAD" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<wf:ExtendedPanel ID="pnlLoginControl" runat="server" />
<wf:ExtendedPanel ID="pnlDomain" runat="server" />
<asp:Label ID="lblDomain" runat="server" />
<asp:DropDownList ID="ddlDominios" runat="server" />
<asp:Label ID="lbllogin" runat="server" />
<asp:TextBox ID="txtlogin" runat="server" />
<asp:Label ID="lblpwd" runat="server" />
<asp:TextBox ID="txtpwd" runat="server" />
<asp:Button ID="btnok" runat="server" />
