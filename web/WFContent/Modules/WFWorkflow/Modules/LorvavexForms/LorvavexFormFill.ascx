<%@ Control Language="C#" AutoEventWireup="false" Inherits="Lorvavex.Forms.UI.LorvavexFormFill" %>
<%@ Register TagPrefix="lfe" Namespace="Lorvavex.Forms.Engine.ServerControls" Assembly="Lorvavex.Forms.Engine" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<telerik:RadTabStrip ID="tsTabs" runat="server" MultiPageID="mpPages" SelectedIndex="0"><Tabs><telerik:RadTab ID="tb01" runat="server" /><telerik:RadTab ID="tb02" runat="server" /></Tabs></telerik:RadTabStrip>
<telerik:RadMultiPage ID="mpPages" runat="server" SelectedIndex="0">
<telerik:RadPageView ID="pagForm" runat="server">
<lfe:FormLoader ID="LorvavexFormContainer" runat="server" />
</telerik:RadPageView>
<telerik:RadPageView ID="pagMessage" runat="server">
<asp:PlaceHolder ID="phMessage" runat="server" />
</telerik:RadPageView>
</telerik:RadMultiPage>
