<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.SelbeRa.WFWorkflow.SelbeRaMSG" %>
<asp:Label ID="lblformname" runat="server" />
<asp:DropDownList ID="ddlForm" runat="server" AutoPostBack="true" />
<asp:Panel ID="pnlDIV" runat="server" />
<asp:Label ID="lblseldiv" runat="server" />
<asp:CheckBoxList ID="cblDIV" runat="server" />
