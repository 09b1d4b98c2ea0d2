<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.MobileConfigThemeItem" %>
<asp:Panel ID="pnTheme" runat="server" CssClass="mobile-theme-item">
<asp:Label ID="lblName" runat="server" />
<asp:DropDownList ID="ddlType" runat="server" AutoPostBack="true" OnSelectedIndexChanged="ddlType_SelectedIndexChanged" />
<asp:Panel ID="pnContent" runat="server" CssClass="mobile-theme-preview" />
</asp:Panel>
