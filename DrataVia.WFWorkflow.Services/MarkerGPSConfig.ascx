<%@ Control Language="VB" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.Services.MarkerGPSConfig" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<%-- Settings of a marker GPS view (MarkerGPSProviderBase.CreateConfigurator loads it as
     ~/EmbeddedResource/DrataVia.WFWorkflow.Services/DrataVia.WFWorkflow.Services.MarkerGPSConfig.ascx):
     the marker whose values the view shows, the values shown in order (lstMarkers) and the ones left out (lstHide). --%>
<fieldset class="gpsconfig">
    <legend><asp:Literal ID="lbLegend" runat="server" /></legend>
    <div class="field">
        <asp:Label ID="lbMarker" runat="server" AssociatedControlID="ddlMarkers" />
        <asp:DropDownList ID="ddlMarkers" runat="server" AutoPostBack="true" OnSelectedIndexChanged="ddlMarkers_SelectedIndexChanged" />
    </div>
    <div class="field">
        <asp:Label ID="lbOrder" runat="server" />
        <telerik:RadListBox ID="lstMarkers" runat="server" AllowReorder="true" AllowTransfer="true" TransferToID="lstHide" EnableDragAndDrop="true" SelectionMode="Multiple" />
        <telerik:RadListBox ID="lstHide" runat="server" SelectionMode="Multiple" EnableDragAndDrop="true" />
    </div>
</fieldset>
