<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.ValdaRex.UI.PageExport" MasterPageFile="~/WFAdmin/ModalAdminPage.master" %>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
<asp:Panel ID="pnlExport" runat="server" />
<asp:Label ID="lblAtencao" runat="server" />
<asp:Label ID="lblAlerta" runat="server" />
<asp:Button ID="btnExport" runat="server" />
<input id="btnCancel" runat="server" type="button" />
</asp:Content>
