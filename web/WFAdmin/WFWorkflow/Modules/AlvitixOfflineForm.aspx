<%@ Page Language="C#" AutoEventWireup="false" Inherits="SELVILOR.Alvitix.Lorvavex.AlvitixOfflineForm1" %>
<%@ Register Src="~/WFControls/WebControls/AccessList.ascx" TagPrefix="uc" TagName="AccessList" %>
<!DOCTYPE html>
<html>
<head runat="server"></head>
<body>
<form runat="server">
<asp:ScriptManager runat="server" />
<asp:Label ID="lblModuleName" runat="server" />
<asp:Label ID="lblformname" runat="server" />
<asp:DropDownList ID="ddlForms" runat="server" AutoPostBack="true" />
<asp:Repeater ID="rptDataSources" runat="server"><ItemTemplate><asp:Label ID="lblDataSources" runat="server" /><asp:HiddenField ID="hfDataSourceId" runat="server" /><asp:Label ID="lbldsName" runat="server" /><asp:DropDownList ID="ddlDataSource" runat="server" /></ItemTemplate></asp:Repeater>
<asp:Label ID="lblTitle" runat="server" />
<asp:TextBox ID="txtTitle" runat="server" />
<asp:Label ID="lblbUsers" runat="server" />
<asp:TextBox ID="txtUsers" runat="server" />
<uc:AccessList ID="usersList" runat="server" />
<asp:Label ID="lblEntryPoint" runat="server" />
<asp:DropDownList ID="ddlEntryPoint" runat="server" />
<asp:Label ID="lblPredecessor" runat="server" />
<asp:DropDownList ID="ddlPredecessor" runat="server" />
<asp:Label ID="lblacesso" runat="server" />
<uc:AccessList ID="listaacesso" runat="server" />
<asp:Button ID="btnok" runat="server" />
<input id="btncancel" runat="server" type="button" />
</form>
</body>
</html>
