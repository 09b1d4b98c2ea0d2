<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.ValdaRex.UI.SubPortalEdit" MasterPageFile="~/WFAdmin/ModalAdminPage.master" %>
<%@ Register Src="~/WFControls/WFAccessList.ascx" TagPrefix="uc" TagName="WFAccessList" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
<asp:Label ID="lblname" runat="server" />
<asp:TextBox ID="txtname" runat="server" />
<asp:RequiredFieldValidator ID="reqname" runat="server" ControlToValidate="txtname" />
<asp:Label ID="lblfolder" runat="server" />
<asp:TextBox ID="txtfolder" runat="server" />
<asp:RequiredFieldValidator ID="reqfolder" runat="server" ControlToValidate="txtfolder" />
<asp:RegularExpressionValidator ID="valfolder" runat="server" ControlToValidate="txtfolder" ValidationExpression="[A-Za-z0-9_-]+/?" />
<asp:Label ID="lbladmin" runat="server" />
<wf:GroupPicker ID="grpadmin" runat="server" />
<asp:Label ID="lblreaders" runat="server" />
<uc:WFAccessList ID="listaacesso" runat="server" />
<asp:Label ID="lbltemplate" runat="server" />
<asp:DropDownList ID="lstpagetemplates" runat="server" />
<asp:Button ID="btnok" runat="server" />
<input id="btncancel" runat="server" type="button" />
</asp:Content>
