<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.GPS" %>
<asp:Label ID="GPSViewLabel" runat="server" />
<asp:DropDownList ID="ddlGPSs" runat="server" />
<asp:PlaceHolder ID="pnSVG" runat="server" />
