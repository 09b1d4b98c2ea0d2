<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.SelbeRa.UI.FormEdit" %>
<%@ Register Src="~/WFControls/TagHeadAdmin.ascx" TagPrefix="uc" TagName="TagHeadAdmin" %>
<%@ Register Src="~/WFAdmin/SelbeRa/Editor/Controls/Form_Settings.ascx" TagPrefix="uc" TagName="FormSettings" %>
<!DOCTYPE html>
<html>
<head runat="server"><title></title><uc:TagHeadAdmin ID="TagHeadAdmin" runat="server" /></head>
<body>
<form id="form1" runat="server">
<asp:ScriptManager runat="server" />
<asp:Literal ID="ltTitle" runat="server" />
<uc:FormSettings ID="FormSettings" runat="server" />
</form>
</body>
</html>
