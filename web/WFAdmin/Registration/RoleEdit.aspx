<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.ValdaRex.UI.RoleEdit" MasterPageFile="~/WFAdmin/ModalAdminPage.master" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
<asp:Label ID="lblportaltitle" runat="server" />
<asp:Label ID="lblportal" runat="server" />
<asp:Label ID="lblname" runat="server" />
<asp:TextBox ID="txtname" runat="server" />
<asp:RequiredFieldValidator ID="reqname" runat="server" ControlToValidate="txtname" />
<asp:CheckBox ID="chkEnabled" runat="server" />
<asp:Label ID="lblusers" runat="server" />
<wf:AccessList ID="users" runat="server" EnableUser="true" />
<asp:Button ID="btnok" runat="server" />
<input id="btncancel" runat="server" type="button" />
</asp:Content>
