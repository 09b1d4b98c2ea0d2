<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.ValdaRex.BaseModules.UI.UserBookConfig" MasterPageFile="~/WFContent/Modules/ModuleConfig.Master" %>
<%@ Register TagPrefix="WFC" Namespace="DrataVia.ValdaRex.Controls.Content" Assembly="DrataVia.ValdaRex.Controls" %>
<%@ Register Src="~/WFContent/Modules/UserBook/UserListEdit.ascx" TagPrefix="uc" TagName="UserListEdit" %>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
<WFC:EditorManager ID="EditorManager1" runat="server" />
<asp:CheckBox ID="chkUseCustomItems" runat="server" Text="Contacts of its own (not the portal's members)" />
<asp:CheckBox ID="chkListInactiveUsers" runat="server" Text="List inactive users" />
<asp:CheckBox ID="chkListSystemUsers" runat="server" Text="List system users" />
<asp:CheckBox ID="chkHideSearch" runat="server" Text="Hide the search" />
<asp:CheckBox ID="chkListOnLoad" runat="server" Text="List when the page opens" />
<asp:CheckBox ID="chkOpenListInPopup" runat="server" Text="Open the list in a popup" />
<table>
<tr><th>Field</th><th>List</th><th>Details</th><th>Order</th><th>Title</th><th>Link</th></tr>
<asp:Repeater ID="rptFields" runat="server"><ItemTemplate><tr>
<td><asp:Label ID="lblField" runat="server" /></td>
<td><asp:CheckBox ID="chkDisplayInList" runat="server" /></td>
<td><asp:CheckBox ID="chkDisplayInDetails" runat="server" /></td>
<td><asp:TextBox ID="txtOrder" runat="server" /></td>
<td><asp:TextBox ID="txtTitle" runat="server" /></td>
<td><asp:DropDownList ID="ddlLink" runat="server"><asp:ListItem Value="0" Text="None" /><asp:ListItem Value="1" Text="Details" /><asp:ListItem Value="2" Text="E-mail" /></asp:DropDownList></td>
</tr></ItemTemplate></asp:Repeater>
</table>
<asp:PlaceHolder ID="phCustom" runat="server">
<uc:UserListEdit ID="ueEditor" runat="server" />
<asp:GridView ID="grdItems" runat="server" AutoGenerateColumns="false"><Columns>
<asp:TemplateField><ItemTemplate><asp:LinkButton ID="lnkEditItem" runat="server" CommandName="EditItem" CommandArgument='<%# Eval("Id") %>' CausesValidation="false" Text='<%# System.Web.HttpUtility.HtmlEncode((string)Eval("Name")) %>' /></ItemTemplate></asp:TemplateField>
<asp:BoundField DataField="Email" />
</Columns></asp:GridView>
</asp:PlaceHolder>
<asp:Button ID="btnok" runat="server" CausesValidation="false" />
<input type="button" id="btncancel" runat="server" onclick="CancelEdit();" />
</asp:Content>
