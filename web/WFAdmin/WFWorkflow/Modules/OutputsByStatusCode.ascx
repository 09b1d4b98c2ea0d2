<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.Modules.UI.OutputsByStatusCode" %>
<asp:Literal ID="litOutputConfig" runat="server" />
<asp:Literal ID="litExplanation" runat="server" />
<asp:HiddenField ID="hdEditKey" runat="server" />
<asp:Label ID="lblType" runat="server" />
<asp:DropDownList ID="ddlOutputType" runat="server"><asp:ListItem Value="exception">Exception</asp:ListItem><asp:ListItem Value="code">HTTP status</asp:ListItem><asp:ListItem Value="range">HTTP status range</asp:ListItem></asp:DropDownList>
<asp:Label ID="lblStart" runat="server" />
<asp:TextBox ID="txtRangeStart" runat="server" />
<asp:Label ID="lblEnd" runat="server" />
<asp:TextBox ID="txtRangeEnd" runat="server" />
<asp:Label ID="lblTitle" runat="server" />
<asp:TextBox ID="txtTitle" runat="server" />
<asp:Button ID="btAddOutput" runat="server" OnClick="Add_Click" CausesValidation="false" />
<asp:CustomValidator ID="ValAddOutput" runat="server" />
<asp:PlaceHolder ID="phOutputs" runat="server">
<asp:Literal ID="litConfiguredOutputs" runat="server" />
<asp:CheckBox ID="chkAttachErrorResponse" runat="server" />
<asp:Repeater ID="rptOutputs" runat="server">
<ItemTemplate><div><%# Eval("Title") %> <asp:LinkButton ID="btnEdit" runat="server" CommandName="edit" Text="Edit" CausesValidation="false" /> <asp:LinkButton ID="btnRemove" runat="server" CommandName="x" Text="X" CausesValidation="false" /></div></ItemTemplate>
</asp:Repeater>
</asp:PlaceHolder>
<asp:PlaceHolder ID="noOutputs" runat="server">
<asp:Literal ID="litNoOutputs" runat="server" />
</asp:PlaceHolder>
