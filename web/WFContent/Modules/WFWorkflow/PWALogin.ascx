<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.PWALogin" %>
<asp:Label ID="lblMessage" runat="server" />
<asp:PlaceHolder ID="phDomain" runat="server" />
<asp:Label ID="lblDomain" runat="server" />
<asp:DropDownList ID="ddlDomain" runat="server" />
<asp:Label ID="lblLogin" runat="server" />
<asp:TextBox ID="txtLogin" runat="server" />
<asp:RequiredFieldValidator ID="reqLogin" runat="server" ControlToValidate="txtLogin" />
<asp:Label ID="lblpwd" runat="server" />
<asp:TextBox ID="txtpwd" runat="server" />
<asp:RequiredFieldValidator ID="reqPwd" runat="server" ControlToValidate="txtpwd" />
<asp:CheckBox ID="chkremember" runat="server" />
<asp:Button ID="btnOk" runat="server" />
