<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.ValdaRex.UI.PageConfig" MasterPageFile="~/WFAdmin/ModalAdminPage.master" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
<asp:Panel ID="pnlconfig" runat="server" />
<asp:Label ID="lblalias" runat="server" />
<asp:TextBox ID="txtalias" runat="server" />
<asp:RequiredFieldValidator ID="reqalias" runat="server" ControlToValidate="txtalias" />
<asp:RegularExpressionValidator ID="vlalias" runat="server" ControlToValidate="txtalias" ValidationExpression="[A-Za-z0-9_-]+" />
<asp:Label ID="lbltitle" runat="server" />
<asp:TextBox ID="txttitle" runat="server" />
<asp:RequiredFieldValidator ID="reqtitle" runat="server" ControlToValidate="txttitle" />
<asp:Label ID="lblkeywords" runat="server" />
<wf:TextArea ID="txtkeywords" runat="server" />
<asp:Label ID="lblmetatags" runat="server" />
<wf:TextArea ID="txtmetatags" runat="server" />
<asp:Label ID="lblreaders" runat="server" />
<wf:AccessList ID="readers" runat="server" />
<asp:Label ID="lbleditors" runat="server" />
<wf:AccessList ID="editors" runat="server" />
<asp:CheckBox ID="chklocal" runat="server" />
<div id="copyoptions" runat="server"></div>
<asp:Label ID="lblcopy" runat="server" />
<asp:CheckBox ID="chkstructure" runat="server" />
<asp:CheckBox ID="chkcontent" runat="server" />
<asp:Label ID="lblcreated" runat="server" />
<asp:Button ID="btnok" runat="server" />
<input id="btncancel" runat="server" type="button" />
<asp:Panel ID="pnlpreview" runat="server" />
<asp:HyperLink ID="lnkpreview" runat="server" />
<input id="btncancel2" runat="server" type="button" />
</asp:Content>
