<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.ValdaRex.BaseModules.UI.UserBook1" %>
<%@ Register Src="~/WFContent/Modules/UserBook/UserList.ascx" TagPrefix="uc" TagName="UserList" %>
<asp:PlaceHolder ID="phSearch" runat="server" />
<asp:TextBox ID="txtSearch" runat="server" />
<asp:Button ID="btSearch" runat="server" />
<uc:UserList ID="usersList" runat="server" />
