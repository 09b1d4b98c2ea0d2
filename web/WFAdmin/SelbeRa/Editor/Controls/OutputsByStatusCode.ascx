<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.SelbeRa.UI.OutputsByStatusCode" %>
<h4><asp:Literal ID="litOutputConfig" runat="server" /></h4>
<p><asp:Literal ID="litExplanation" runat="server" /></p>
<asp:HiddenField ID="hdEditKey" runat="server" />
<p><asp:Label ID="lblType" runat="server" /> <asp:DropDownList ID="ddlOutputType" runat="server"><asp:ListItem Value="exception" Text="Exception" /><asp:ListItem Value="code" Text="HTTP status" /><asp:ListItem Value="range" Text="HTTP status range" /></asp:DropDownList>
<asp:Label ID="lblStart" runat="server" /> <asp:TextBox ID="txtRangeStart" runat="server" Columns="4" />
<asp:Label ID="lblEnd" runat="server" /> <asp:TextBox ID="txtRangeEnd" runat="server" Columns="4" />
<asp:Label ID="lblTitle" runat="server" /> <asp:TextBox ID="txtTitle" runat="server" />
<asp:Button ID="btAddOutput" runat="server" CausesValidation="false" OnClick="Add_Click" /> <asp:CustomValidator ID="ValAddOutput" runat="server" /></p>
<asp:PlaceHolder ID="phOutputs" runat="server">
<p><asp:Literal ID="litConfiguredOutputs" runat="server" /></p>
<asp:Repeater ID="rptOutputs" runat="server">
<HeaderTemplate><ul></HeaderTemplate>
<ItemTemplate><li><%# Eval("Title") %> <asp:LinkButton ID="lnkEdit" runat="server" CommandName="edit" Text="edit" CausesValidation="false" /> <asp:LinkButton ID="lnkRemove" runat="server" CommandName="x" Text="x" CausesValidation="false" /></li></ItemTemplate>
<FooterTemplate></ul></FooterTemplate>
</asp:Repeater>
</asp:PlaceHolder>
<asp:PlaceHolder ID="noOutputs" runat="server"><p><asp:Literal ID="litNoOutputs" runat="server" /></p></asp:PlaceHolder>
<p><asp:CheckBox ID="chkAttachErrorResponse" runat="server" Text="Attach the error response" /></p>
