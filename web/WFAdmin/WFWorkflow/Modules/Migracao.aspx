<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.SelbeRa.WFWorkflow.Migracao" %>
<%@ Register Src="~/WFControls/TagHeadAdmin.ascx" TagPrefix="uc" TagName="TagHeadAdmin" %>
<html><head runat="server"><title></title></head><body><form id="form1" runat="server">
<uc:TagHeadAdmin ID="TagHeadAdmin" runat="server" />
<asp:ScriptManager ID="ScriptManager1" runat="server" />
<asp:UpdatePanel ID="UpdatePanel1" runat="server" />
<asp:Label ID="lblProcesses" runat="server" />
<asp:PlaceHolder ID="phProcessos" runat="server" />
<asp:Label ID="lblForms" runat="server" />
<asp:PlaceHolder ID="phForms" runat="server" />
<asp:PlaceHolder ID="phResult" runat="server" />
<asp:HyperLink ID="lnkLogin" runat="server" />
<asp:Button ID="btnok" runat="server" />
<asp:Button ID="btnForms" runat="server" />
<asp:Button ID="btnPages" runat="server" />
</form></body></html>
