<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.SelbeRa.UI.FormPicker" %>
<%@ Register TagPrefix="vru" Namespace="DrataVia.ValdaRex.UI" Assembly="DrataVia.ValdaRex.UI" %>
<asp:Label ID="lblportal" runat="server" />
<vru:MyList ID="lstportal" runat="server" />
<asp:Label ID="lblarea" runat="server" />
<vru:MyList ID="lstarea" runat="server" />
<asp:Label ID="lblform" runat="server" />
<vru:MyList ID="lstform" runat="server" />
