<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.Criacao" %>
<asp:Label ID="lblprocessotit" runat="server" />
<asp:Label ID="lblprocesso" runat="server" />
<asp:Panel ID="pnlItemId" runat="server">
<asp:Label ID="lbliditemtit" runat="server" />
<asp:Label ID="lbliditem" runat="server" />
</asp:Panel>
<asp:Label ID="lblnome" runat="server" AssociatedControlID="txtnome" />
<asp:TextBox ID="txtnome" runat="server" />
<asp:Label ID="lblprioridade" runat="server" />
<asp:RadioButtonList ID="optPrioridade" runat="server" />
<asp:Panel ID="InicioDireto" runat="server">
<asp:Button ID="btnok" runat="server" />
</asp:Panel>
<asp:Panel ID="pnlDecisoes" runat="server" Visible="false">
<asp:Repeater ID="lstdecisoes" runat="server"><ItemTemplate><asp:Button ID="btndecisao" runat="server" /></ItemTemplate></asp:Repeater>
</asp:Panel>
