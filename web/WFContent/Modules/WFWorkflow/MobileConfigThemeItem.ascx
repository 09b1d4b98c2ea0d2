<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.MobileConfigThemeItem" %>
<asp:Panel ID="pnTheme" runat="server" />
<asp:Label ID="lblName" runat="server" />
<asp:DropDownList ID="ddlType" runat="server" />
<asp:Panel ID="pnContent" runat="server" />
