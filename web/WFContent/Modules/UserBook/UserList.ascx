<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.ValdaRex.BaseModules.UI.UserList" %>
<%@ Register Src="~/WFContent/Modules/UserBook/UserListItem.ascx" TagPrefix="uc" TagName="UserListItem" %>
<asp:Repeater ID="rptUsers" runat="server"><ItemTemplate><uc:UserListItem ID="userItem" runat="server" /></ItemTemplate></asp:Repeater>
