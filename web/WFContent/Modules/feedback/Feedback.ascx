<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.ValdaRex.BaseModules.UI.Feedback" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<asp:Panel ID="pnlsubjects" runat="server">
<asp:Repeater ID="repsubjects" runat="server"><ItemTemplate><asp:HyperLink ID="editlink" runat="server" /><asp:ImageButton ID="btndel" runat="server" /><asp:Label ID="lblsubject" runat="server" /></ItemTemplate></asp:Repeater>
</asp:Panel>
<asp:UpdatePanel ID="pnlforms" runat="server"><ContentTemplate>
<asp:Panel ID="pnlform" runat="server">
<wf:ExtendedPanel ID="pnlsubject" runat="server">
<asp:Label ID="lblsubject" runat="server" />
<asp:DropDownList ID="lstsubject" runat="server" />
</wf:ExtendedPanel>
<asp:Label ID="lblname" runat="server" />
<asp:TextBox ID="txtname" runat="server" />
<asp:RequiredFieldValidator ID="reqname" runat="server" ControlToValidate="txtname" />
<asp:Label ID="lblemail" runat="server" />
<asp:TextBox ID="txtemail" runat="server" />
<asp:RequiredFieldValidator ID="reqemail" runat="server" ControlToValidate="txtemail" />
<asp:RegularExpressionValidator ID="vlemail" runat="server" ControlToValidate="txtemail" ValidationExpression="[^@\s]+@[^@\s]+" />
<wf:ExtendedPanel ID="pnlfree1" runat="server">
<asp:Label ID="lblfree1" runat="server" />
<asp:TextBox ID="txtfree1" runat="server" />
<asp:RequiredFieldValidator ID="reqfree1" runat="server" ControlToValidate="txtfree1" />
</wf:ExtendedPanel>
<wf:ExtendedPanel ID="pnlfree2" runat="server">
<asp:Label ID="lblfree2" runat="server" />
<asp:TextBox ID="txtfree2" runat="server" />
<asp:RequiredFieldValidator ID="reqfree2" runat="server" ControlToValidate="txtfree2" />
</wf:ExtendedPanel>
<asp:Label ID="lblmessage" runat="server" />
<asp:TextBox ID="txtmessage" runat="server" />
<asp:RequiredFieldValidator ID="reqmessage" runat="server" ControlToValidate="txtmessage" />
<asp:Button ID="btnsend" runat="server" />
</asp:Panel>
</ContentTemplate></asp:UpdatePanel>
