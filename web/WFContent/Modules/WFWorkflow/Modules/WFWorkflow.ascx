<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.SelbeRa.WFWorkflow.SelbeRaModule" %>
<div id="divTabs" runat="server"></div>
<asp:TextBox ID="breaklineinputhidden" runat="server" />
<asp:PlaceHolder ID="plhForm" runat="server" />
<asp:Label ID="lblFormMessage" runat="server" />
