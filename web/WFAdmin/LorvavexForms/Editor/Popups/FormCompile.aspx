<%@ Page Language="C#" AutoEventWireup="false" Inherits="Lorvavex.Forms.UI.FormCompile" MasterPageFile="EditorModal.Master" %>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
<asp:Repeater ID="rptMessages" runat="server"><ItemTemplate><div class='msg<%# Eval("Type") %>'><%# Eval("Text") %></div></ItemTemplate></asp:Repeater>
<asp:CheckBoxList ID="chkDropColumns" runat="server" />
<asp:Button ID="btnPublish" runat="server" />
<asp:Button ID="btnClose" runat="server" />
</asp:Content>
