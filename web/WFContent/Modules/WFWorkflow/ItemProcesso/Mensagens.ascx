<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.Mensagens" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<asp:Panel ID="pnlNewMessages" runat="server">
<asp:Literal ID="newconversationlbl" runat="server" />
<asp:Button ID="btnTo" runat="server" />
<telerik:RadAutoCompleteBox ID="acbTo" runat="server" />
<asp:Button ID="btnCC" runat="server" />
<telerik:RadAutoCompleteBox ID="acbCC" runat="server" />
<asp:Label ID="lblSubject" runat="server" AssociatedControlID="txtSubject" />
<asp:TextBox ID="txtSubject" runat="server" />
<asp:TextBox ID="txtMessage" runat="server" TextMode="MultiLine" />
<asp:Button ID="btnSend" runat="server" />
</asp:Panel>
<asp:Panel ID="pnlContent" runat="server">
<asp:Literal ID="lblconversas" runat="server" />
<asp:Repeater ID="rptHeader" runat="server">
<ItemTemplate>
<div class="conversation">
<asp:Label ID="lblMsgSubject" runat="server" />
<asp:Label ID="lblMsgTotal" runat="server" />
<asp:Label ID="lblNew" runat="server" /> <asp:Label ID="lblMsgNew" runat="server" />
<asp:Repeater ID="rptContent" runat="server">
<ItemTemplate>
<div class="message"><%# Eval("SenderName") %> (<%# Eval("StepLabel") %>: <%# Eval("SenderStep") %>) <%# Eval("DateCreated") %><br />
<%# Eval("ToLabel") %>: <%# Eval("RecipientName") %> <%# Eval("CCLabel") %>: <%# Eval("CCName") %><br />
<%# Eval("Message") %></div>
</ItemTemplate>
</asp:Repeater>
<asp:Panel ID="pnlResposta" runat="server">
<asp:TextBox ID="txtReply" runat="server" TextMode="MultiLine" />
<asp:Button ID="btnReply" runat="server" Text="&#8617;" />
</asp:Panel>
</div>
</ItemTemplate>
</asp:Repeater>
</asp:Panel>
<asp:Panel ID="pnlUsers" runat="server" Visible="false">
<asp:Literal ID="lblUserTitle" runat="server" />
<asp:Repeater ID="rptUsers" runat="server">
<ItemTemplate>
<div><%# Eval("UserFullName") %> <asp:Button ID="btnUserAdd" runat="server" Text="+" />
<asp:Repeater ID="rptUsersSteps" runat="server" OnItemDataBound="rptItemDataBound"><ItemTemplate><asp:Label ID="lblUserSteps" runat="server" /></ItemTemplate></asp:Repeater></div>
</ItemTemplate>
</asp:Repeater>
<telerik:RadAutoCompleteBox ID="acbUserTo" runat="server" />
<telerik:RadAutoCompleteBox ID="acbUserCC" runat="server" />
<asp:Button ID="btnUsersOK" runat="server" />
<asp:Button ID="btnUsersCancel" runat="server" />
</asp:Panel>
