<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.ProcessoRestore" %>
<html>
<head runat="server"></head>
<form id="form1" runat="server">
<asp:ScriptManager runat="server"><Scripts><asp:ScriptReference Path="/WFResources/Themes/js/wf-admin.js" /></Scripts></asp:ScriptManager>
<asp:UpdatePanel ID="updRestore" runat="server" />
<asp:Panel ID="pnlStart" runat="server">
<div id="pointsel" runat="server">
<asp:Label ID="lblPoints" runat="server" AssociatedControlID="ddlpoints" />
<asp:DropDownList ID="ddlpoints" runat="server" />
</div>
<div id="fileupl" runat="server">
<asp:Label ID="lblupload" runat="server" AssociatedControlID="fupWorkflow" />
<asp:FileUpload ID="fupWorkflow" runat="server" />
</div>
<asp:Button ID="btnPrepare" runat="server" />
<input type="button" id="btnPrepCancel" runat="server" />
</asp:Panel>
<asp:Panel ID="pnlConfirm" runat="server">
<asp:Label ID="lblconfirm" runat="server" />
<asp:Repeater ID="rptActions" runat="server">
<ItemTemplate><div><asp:Label ID="lbltype" runat="server" /> <asp:Label ID="lblMessage" runat="server" /></div></ItemTemplate>
</asp:Repeater>
<asp:Button ID="btnConfirmOk" runat="server" />
<input type="button" id="btnConfirmCancel" runat="server" />
</asp:Panel>
<asp:Panel ID="pnlResult" runat="server" Visible="false">
<asp:Label ID="lblresultTitle" runat="server" />
<asp:Repeater ID="rptMessages" runat="server">
<ItemTemplate><div><asp:Label ID="lbltype" runat="server" /> <asp:Label ID="lblMessage" runat="server" /></div></ItemTemplate>
</asp:Repeater>
<input type="button" id="btnClose" runat="server" />
</asp:Panel>
</form>
</html>
