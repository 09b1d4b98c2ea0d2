<%@ Page Language="C#" AutoEventWireup="false" Inherits="SELVILOR.Alvitix.UI.DataSourceConfig" %>
<%@ Register Src="DataSourceProcedureConfig.ascx" TagPrefix="uc" TagName="DataSourceProcedure" %>
<%@ Register Src="DataSourceWebService.ascx" TagPrefix="uc" TagName="DataSourceWebService" %>
<%@ Register Src="DataSourceXMLConfig.ascx" TagPrefix="uc" TagName="DataSourceXML" %>
<!DOCTYPE html>
<html>
<head runat="server"></head>
<body>
<form runat="server">
<asp:Label ID="lblTitle" runat="server" />
<asp:TextBox ID="txtTitle" runat="server" />
<asp:Label ID="lblType" runat="server" />
<asp:DropDownList ID="ddlType" runat="server" AutoPostBack="true" />
<asp:MultiView ID="mvType" runat="server">
<asp:View ID="vwProcedure" runat="server"><uc:DataSourceProcedure ID="ucProcedure" runat="server" /></asp:View>
<asp:View ID="vwWebService" runat="server"><uc:DataSourceWebService ID="ucWebService" runat="server" /></asp:View>
<asp:View ID="vwXML" runat="server"><uc:DataSourceXML ID="ucXML" runat="server" /></asp:View>
</asp:MultiView>
<asp:Repeater ID="rptParams" runat="server"><ItemTemplate><asp:Label ID="lblName" runat="server" /><asp:HiddenField ID="hidType" runat="server" /><asp:TextBox ID="txtExecValue" runat="server" /><asp:TextBox ID="txtTestValue" runat="server" /></ItemTemplate></asp:Repeater>
<asp:Button ID="btnTest" runat="server" />
<asp:Label ID="lblMessage" runat="server" />
<asp:Repeater ID="rptReturn" runat="server"><ItemTemplate><%# Eval("Name") %> (<%# Eval("Type") %>)</ItemTemplate></asp:Repeater>
<asp:Button ID="btnok" runat="server" />
</form>
</body>
</html>
