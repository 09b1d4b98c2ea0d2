<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.ValdaRex.BaseModules.UI.ClassifiedsDetail" MasterPageFile="~/WFContent/Modules/ModulePopup.Master" %>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
<asp:Panel ID="pnldetail" runat="server">
<h1><asp:Label ID="lbltitle" runat="server" /></h1>
<asp:Image ID="imgimage" runat="server" />
<p><asp:Label ID="lbldescription" runat="server" /></p>
<p><asp:Label ID="lblprice" runat="server" /> <asp:Label ID="lblpublish" runat="server" /></p>
<p><asp:HyperLink ID="lnkusername" runat="server" /> <asp:Label ID="lbluserphone" runat="server" /></p>
<asp:Repeater ID="repimages" runat="server"><ItemTemplate><img src="<%# Container.DataItem %>" alt="" /></ItemTemplate></asp:Repeater>
</asp:Panel>
</asp:Content>
