<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.SelbeRa.UI.FormGridConfig" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<!DOCTYPE html>
<html>
<head runat="server"><title></title></head>
<body>
<form id="form1" runat="server">
<asp:ScriptManager runat="server" />
<asp:DropDownList ID="ddlForm" runat="server" />
<asp:Literal ID="msg" runat="server" />
<telerik:RadGrid ID="grdFields" runat="server" />
<asp:Button ID="btnSave" runat="server" />
<asp:Button ID="btnCancel" runat="server" />
</form>
</body>
</html>
