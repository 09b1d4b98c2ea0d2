<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.Modules.UI.HierarquiaSet" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<html><head runat="server"><script type="text/javascript" src="../../../WFResources/Themes/js/wf-admin.js"></script><title></title></head><body><form id="form1" runat="server">
<asp:Label ID="lblModuleName" runat="server" />
<asp:Label ID="lblnome" runat="server" />
<asp:TextBox ID="txtnome" runat="server" />
<asp:RequiredFieldValidator ID="obrnome" runat="server" ControlToValidate="txtnome" />
<asp:Label ID="lblrole" runat="server" />
<wf:RolePicker ID="rpkRole" runat="server" />
<asp:Label ID="lblhiername" runat="server" />
<asp:TextBox ID="txthiername" runat="server" />
<asp:Button ID="btnadd" runat="server" />
<asp:DataList ID="lsthier" runat="server"><ItemTemplate><asp:Label ID="lblmapping" runat="server" /> <asp:LinkButton ID="lnkDelete" runat="server" CommandName="Delete" Text="X" CausesValidation="false" /></ItemTemplate></asp:DataList>
<asp:Button ID="btnok" runat="server" />
<input type="button" id="btncancel" runat="server" />
</form></body></html>
