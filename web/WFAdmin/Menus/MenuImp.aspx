<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.ValdaRex.UI.MenuImp" MasterPageFile="~/WFAdmin/ModalAdminPage.master" %>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
<asp:Label ID="lblalias" runat="server" />
<asp:TextBox ID="txtalias" runat="server" />
<asp:RequiredFieldValidator ID="reqalias" runat="server" ControlToValidate="txtalias" />
<asp:RegularExpressionValidator ID="vlalias" runat="server" ControlToValidate="txtalias" ValidationExpression="[A-Za-z0-9_-]+" />
<asp:Label ID="lblfile" runat="server" />
<asp:FileUpload ID="uploadfile" runat="server" />
<asp:RequiredFieldValidator ID="reqfile" runat="server" ControlToValidate="uploadfile" />
<asp:Button ID="btnok" runat="server" />
<input id="btncancel" runat="server" type="button" />
</asp:Content>
