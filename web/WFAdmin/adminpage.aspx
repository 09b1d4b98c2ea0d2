<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.ValdaRex.UI.AdminPage" MasterPageFile="~/WFAdmin/AdmMaster.Master" %>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
<asp:Label ID="lbluser" runat="server" />
<asp:Literal ID="litAtalhos" runat="server" />
<asp:Literal ID="litCriarProcessos" runat="server" />
<asp:Literal ID="litMsgProcessos" runat="server" />
<a href="/WFAdmin/WFWorkflow/Processos.aspx"><asp:Label ID="lblAcessarProcessos" runat="server" /></a>
<asp:Literal ID="litCriarFormularios" runat="server" />
<asp:Literal ID="litMsgForms" runat="server" />
<a href="/WFAdmin/LorvavexForms/Formularios.aspx"><asp:Label ID="lblAcessarForms" runat="server" /></a>
<asp:Literal ID="litCriarPaginas" runat="server" />
<asp:Literal ID="litMsgPaginas" runat="server" />
<a href="/WFAdmin/Pages/Pages.aspx"><asp:Label ID="lblAcessarPaginas" runat="server" /></a>
<asp:Literal ID="litCriarMenus" runat="server" />
<asp:Literal ID="litMsgMenus" runat="server" />
<a href="/WFAdmin/Menus/Menus.aspx"><asp:Label ID="lblAcessarMenus" runat="server" /></a>
</asp:Content>
