<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.Mensagens" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<asp:Panel ID="pnlNewMessages" runat="server" />
<asp:Literal ID="newconversationlbl" runat="server" />
<asp:Button ID="btnTo" runat="server" />
<telerik:RadAutoCompleteBox ID="acbTo" runat="server" />
<asp:Button ID="btnCC" runat="server" />
<telerik:RadAutoCompleteBox ID="acbCC" runat="server" />
<asp:Label ID="lblSubject" runat="server" />
<asp:TextBox ID="txtSubject" runat="server" />
<asp:TextBox ID="txtMessage" runat="server" />
<asp:Button ID="btnSend" runat="server" />
<asp:Panel ID="pnlContent" runat="server" />
<asp:Literal ID="lblconversas" runat="server" />
<asp:Repeater ID="rptHeader" runat="server" />
<asp:Panel ID="pnlUsers" runat="server" />
<asp:Literal ID="lblUserTitle" runat="server" />
<asp:Repeater ID="rptUsers" runat="server" />
<telerik:RadAutoCompleteBox ID="acbUserTo" runat="server" />
<telerik:RadAutoCompleteBox ID="acbUserCC" runat="server" />
<asp:Button ID="btnUsersOK" runat="server" />
<asp:Button ID="btnUsersCancel" runat="server" />
