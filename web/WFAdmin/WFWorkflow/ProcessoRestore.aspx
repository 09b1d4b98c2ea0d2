<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.ProcessoRestore" %>
<html>
<head runat="server"></head>
<form id="form1" runat="server">
<asp:ScriptManager runat="server" />
<asp:UpdatePanel ID="updRestore" runat="server" />
<asp:Panel ID="pnlStart" runat="server" />
<div id="pointsel" runat="server"></div>
<asp:Label ID="lblPoints" runat="server" />
<asp:DropDownList ID="ddlpoints" runat="server" />
<div id="fileupl" runat="server"></div>
<asp:Label ID="lblupload" runat="server" />
<asp:FileUpload ID="fupWorkflow" runat="server" />
<asp:Button ID="btnPrepare" runat="server" />
<input type="button" id="btnPrepCancel" runat="server" />
<asp:Panel ID="pnlConfirm" runat="server" />
<asp:Label ID="lblconfirm" runat="server" />
<asp:Repeater ID="rptActions" runat="server" />
<asp:Button ID="btnConfirmOk" runat="server" />
<input type="button" id="btnConfirmCancel" runat="server" />
<asp:Panel ID="pnlResult" runat="server" />
<asp:Label ID="lblresultTitle" runat="server" />
<asp:Repeater ID="rptMessages" runat="server" />
<input type="button" id="btnClose" runat="server" />
</form>
</html>
