<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.ValdaRex.UI.WFPagePicker" %>
<asp:UpdatePanel ID="updPagePicker" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
<asp:Label ID="lblportal" runat="server" />
<asp:DropDownList ID="ddlPortal" runat="server" />
<asp:PlaceHolder ID="phArea" runat="server">
<asp:Label ID="lblarea" runat="server" />
<asp:DropDownList ID="ddlArea" runat="server" />
</asp:PlaceHolder>
<asp:PlaceHolder ID="phPage" runat="server">
<asp:Label ID="lblpage" runat="server" />
<asp:DropDownList ID="ddlPage" runat="server" />
</asp:PlaceHolder>
