<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.WFMarkerList1" %>
<%@ Register TagPrefix="uc" TagName="LorvavexLoader" Src="~/WFContent/Modules/WFWorkflow/LorvavexLoader.ascx" %>
<%@ Register TagPrefix="uc" TagName="WFMarkerList" Src="~/WFContent/Modules/WFWorkflow/WFMarkerList.ascx" %>
<html>
<head runat="server"></head>
<form id="form1" runat="server">
<asp:ScriptManager ID="ScriptManager1" runat="server" />
<asp:UpdatePanel ID="pnlMarkers" runat="server" />
<asp:Timer ID="refreshTimer" runat="server" />
<asp:HiddenField ID="updValue" runat="server" />
<asp:LinkButton ID="updateButton" runat="server" />
<asp:Label ID="lblNoItemsFound" runat="server" />
<asp:Label ID="lblExecuting" runat="server" />
<uc:WFMarkerList ID="WFMarkerList" runat="server" />
<asp:Button ID="btnExport" runat="server" />
<asp:Button ID="btnExportCSV" runat="server" />
<uc:LorvavexLoader ID="LorvavexLoader" runat="server" />
</form>
</html>
