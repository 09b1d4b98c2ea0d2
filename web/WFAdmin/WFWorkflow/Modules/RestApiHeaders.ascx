<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.Modules.UI.RestApiHeaders" %>
<%@ Register TagPrefix="wfs" Namespace="DrataVia.WFWorkflow.Services.UI" Assembly="DrataVia.WFWorkflow.Services" %>
<asp:DropDownList ID="ddlKeys" runat="server"><asp:ListItem Value="">CUSTOM</asp:ListItem><asp:ListItem>Accept</asp:ListItem><asp:ListItem>Authorization</asp:ListItem><asp:ListItem>Cache-Control</asp:ListItem><asp:ListItem>Accept-Language</asp:ListItem><asp:ListItem>User-Agent</asp:ListItem></asp:DropDownList>
<asp:Button ID="btnAdd" runat="server" OnClick="Add_Click" CausesValidation="false" />
<asp:Literal ID="litName" runat="server" />
<asp:Literal ID="litValue" runat="server" />
<asp:Literal ID="litTestValue" runat="server" />
<asp:Repeater ID="rptItems" runat="server"><ItemTemplate><asp:TextBox ID="txtKey" runat="server" /><wfs:LorvavexContextList ID="ddlParValue" runat="server" /><asp:TextBox ID="txtTest" runat="server" /><asp:Button ID="btnRemove" runat="server" Text="X" CausesValidation="false" /></ItemTemplate></asp:Repeater>
