<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.Modules.UI.RestApiParameters" %>
<%@ Register TagPrefix="wfs" Namespace="DrataVia.WFWorkflow.Services.UI" Assembly="DrataVia.WFWorkflow.Services" %>
<asp:Literal ID="litParameters" runat="server" />
<asp:Button ID="btnAdd" runat="server" OnClick="Add_Click" CausesValidation="false" />
<asp:Literal ID="litName" runat="server" />
<asp:Literal ID="litValue" runat="server" />
<asp:Literal ID="litTestValue" runat="server" />
<asp:Repeater ID="rptItems" runat="server"><ItemTemplate><asp:TextBox ID="txtKey" runat="server" /><wfs:LorvavexContextList ID="ddlParValue" runat="server" /><asp:TextBox ID="txtTest" runat="server" /><asp:Button ID="btnRemove" runat="server" Text="X" CausesValidation="false" /></ItemTemplate></asp:Repeater>
