<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.ValdaRex.UI.TranslationEdit" MasterPageFile="~/WFAdmin/ModalAdminPage.master" %>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
<asp:Label ID="lbllanguage" runat="server" />
<asp:TextBox ID="txtlanguage" runat="server" />
<asp:RequiredFieldValidator ID="reqlanguage" runat="server" ControlToValidate="txtlanguage" />
<asp:Label ID="lblnamekey" runat="server" />
<asp:TextBox ID="txtnamekey" runat="server" />
<asp:RequiredFieldValidator ID="reqnamekey" runat="server" ControlToValidate="txtnamekey" />
<asp:Label ID="lblmessage" runat="server" />
<asp:TextBox ID="txtmessage" runat="server" />
<asp:RequiredFieldValidator ID="reqmessage" runat="server" ControlToValidate="txtmessage" />
<asp:Button ID="btnok" runat="server" />
<input id="btncancel" runat="server" type="button" />
</asp:Content>
