<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.MobileConfigMenuItem" %>
<asp:TextBox ID="txtName" runat="server" />
<asp:DropDownList ID="ddlType" runat="server" />
<asp:DropDownList ID="ddlValue" runat="server" />
<asp:TextBox ID="txtValue" runat="server" />
<asp:RequiredFieldValidator ID="reqUrl" runat="server" Visible="false" />
<asp:Label ID="lblDesc" runat="server" />
<asp:Button ID="bntRemove" runat="server" />
