<%@ Page Language="C#" AutoEventWireup="false" Inherits="SELVILOR.Alvitix.Lorvavex.AlvitixFormMobile1" %>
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
<asp:Label ID="lblacesso" runat="server" />
<uc:AccessList ID="listaacesso" runat="server" />
<asp:CheckBox ID="chkMultiple" runat="server" />
<asp:Button ID="btnok" runat="server" />
<input id="btncancel" runat="server" type="button" />
</form>
</body>
</html>
