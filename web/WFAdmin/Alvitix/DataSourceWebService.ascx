<%@ Control Language="C#" AutoEventWireup="false" Inherits="SELVILOR.Alvitix.UI.DataSourceWebService" %>
<asp:Label ID="lblUrl" runat="server" />
<asp:TextBox ID="txtUrl" runat="server" />
<asp:Button ID="btnWSCheckUrl" runat="server" />
<asp:Label ID="lblWSMethod" runat="server" />
<asp:DropDownList ID="ddlWSMethod" runat="server" AutoPostBack="true" />
