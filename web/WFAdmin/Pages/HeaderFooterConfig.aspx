<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.ValdaRex.UI.HeaderFooterConfig" MasterPageFile="~/WFAdmin/ModalAdminPage.master" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
<asp:Label ID="lblalias" runat="server" />
<asp:TextBox ID="txtalias" runat="server" />
<asp:RequiredFieldValidator ID="reqalias" runat="server" ControlToValidate="txtalias" />
<asp:Label ID="lbleditors" runat="server" />
<wf:AccessList ID="lsteditors" runat="server" />
<asp:Button ID="btnok" runat="server" />
<input id="btncancel" runat="server" type="button" />
</asp:Content>
