<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.ValdaRex.UI.LocationEdit" MasterPageFile="~/WFAdmin/ModalAdminPage.master" %>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
<asp:Label ID="lblname" runat="server" />
<asp:TextBox ID="txtname" runat="server" />
<asp:RequiredFieldValidator ID="reqname" runat="server" ControlToValidate="txtname" />
<asp:Label ID="lbltimezone" runat="server" />
<asp:TextBox ID="txttimezone" runat="server" />
<asp:RegularExpressionValidator ID="valtimezone" runat="server" ControlToValidate="txttimezone" ValidationExpression="[+-]?\d{1,2}" />
<asp:RequiredFieldValidator ID="reqtimezone" runat="server" ControlToValidate="txttimezone" />
<asp:Button ID="btnok" runat="server" />
<input id="btncancel" runat="server" type="button" />
</asp:Content>
