<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.ValdaRex.BaseModules.UI.EditoriaEdit" MasterPageFile="~/WFAdmin/ModalAdminPage.master" %>
<%@ Register Src="~/WFControls/WFAccessList.ascx" TagPrefix="uc" TagName="WFAccessList" %>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
<asp:Label ID="lblnome" runat="server" />
<asp:TextBox ID="txtnome" runat="server" MaxLength="100" />
<asp:RequiredFieldValidator ID="reqnome" runat="server" ControlToValidate="txtnome" />
<asp:Label ID="lblreaders" runat="server" />
<uc:WFAccessList ID="lstreaders" runat="server" />
<asp:Label ID="lbleditors" runat="server" />
<uc:WFAccessList ID="lsteditors" runat="server" />
<asp:Button ID="btnok" runat="server" />
<input id="btncancel" runat="server" type="button" />
</asp:Content>
