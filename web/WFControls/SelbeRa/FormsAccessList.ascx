<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.SelbeRa.UI.FormsAccessList" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<div id="divControl" runat="server"></div>
<wf:SelectList ID="selItems" runat="server" />
<asp:Label ID="txtview1" runat="server" />
<asp:Label ID="lblview1" runat="server" />
<asp:Label ID="txtview2" runat="server" />
<asp:Label ID="lblview2" runat="server" />
<asp:TextBox ID="lbxAceitosHidden" runat="server" />
