<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.Modules.UI.XmlAttach" %>
<html><head runat="server"><script type="text/javascript" src="../../../WFResources/Themes/js/wf-admin.js"></script><title></title></head><body><form id="form1" runat="server">
<asp:Label ID="lblModuleName" runat="server" />
<asp:Label ID="lblName" runat="server" />
<asp:TextBox ID="txtName" runat="server" />
<asp:Label ID="lblSelect" runat="server" />
<asp:DropDownList ID="ddlActivities" runat="server" />
<asp:Button ID="btnOK" runat="server" />
<input type="button" id="btnCancel" runat="server" />
</form></body></html>
