<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.SelbeRa.WFWorkflow.SelbeRaMSG1" %>
<asp:PlaceHolder ID="plhForm" runat="server" />
<asp:TextBox ID="breaklineinputhidden" runat="server" />
