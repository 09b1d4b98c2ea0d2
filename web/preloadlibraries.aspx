<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.PreloadLibraries" %>
<%@ Register TagPrefix="uc" TagName="Preloader" Src="~/WFContent/Modules/WFWorkflow/Preloader.ascx" %>
<html>
<head runat="server"></head>
<form id="form1" runat="server">
<asp:Panel ID="pnlInstructions" runat="server" />
<uc:Preloader ID="Preloader1" runat="server" />
</form>
</html>
