<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.ValdaRex.UI.AdminPage" MasterPageFile="~/WFAdmin/AdmMaster.Master" %>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
<asp:Label ID="lbluser" runat="server" />
<asp:Literal ID="litAtalhos" runat="server" />
<asp:Literal ID="litCriarProcessos" runat="server" />
<asp:Literal ID="litMsgProcessos" runat="server" />
<asp:Label ID="lblAcessarProcessos" runat="server" />
<asp:Literal ID="litCriarFormularios" runat="server" />
<asp:Literal ID="litMsgForms" runat="server" />
<asp:Label ID="lblAcessarForms" runat="server" />
<asp:Literal ID="litCriarPaginas" runat="server" />
<asp:Literal ID="litMsgPaginas" runat="server" />
<asp:Label ID="lblAcessarPaginas" runat="server" />
<asp:Literal ID="litCriarMenus" runat="server" />
<asp:Literal ID="litMsgMenus" runat="server" />
<asp:Label ID="lblAcessarMenus" runat="server" />
</asp:Content>
