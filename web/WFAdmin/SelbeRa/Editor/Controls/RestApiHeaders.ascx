<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.SelbeRa.UI.RestApiHeaders" %>
<p><asp:DropDownList ID="ddlKeys" runat="server"><asp:ListItem Value="Accept" /><asp:ListItem Value="Authorization" /><asp:ListItem Value="Content-Type" /><asp:ListItem Value="User-Agent" /><asp:ListItem Value="" Text="CUSTOM" /></asp:DropDownList>
<asp:Button ID="btnAdd" runat="server" CausesValidation="false" OnClick="Add_Click" /></p>
<table><tr><th><asp:Literal ID="litName" runat="server" /></th><th><asp:Literal ID="litValue" runat="server" /></th><th><asp:Literal ID="litTestValue" runat="server" /></th><th></th></tr>
<asp:Repeater ID="rptItems" runat="server">
<ItemTemplate><tr><td><asp:TextBox ID="txtKey" runat="server" Text='<%# Eval("Key") %>' /></td><td><asp:TextBox ID="txtValue" runat="server" Text='<%# Eval("Value") %>' /></td><td><asp:TextBox ID="txtTest" runat="server" Text='<%# Eval("TestValue") %>' /></td><td><asp:Button ID="btnRemove" runat="server" Text="x" CommandName="remove" CausesValidation="false" /></td></tr></ItemTemplate>
</asp:Repeater>
</table>
