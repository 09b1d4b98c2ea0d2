<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.WFAnalytics1" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<%@ Register TagPrefix="vrcc" Namespace="DrataVia.ValdaRex.Controls.Content" Assembly="DrataVia.ValdaRex.Controls" %>
<html>
<head id="Head1" runat="server"><script type="text/javascript" src="../../../WFResources/Themes/js/wf-admin.js"></script></head>
<form id="form1" runat="server">
<asp:ScriptManager ID="ScriptManager1" runat="server" />
<vrcc:EditorManager ID="EditorManager1" runat="server" />
<asp:Label ID="lbltitle" runat="server" />
<telerik:RadTabStrip ID="tbConfig" runat="server" MultiPageID="configPages"><Tabs><telerik:RadTab /><telerik:RadTab /><telerik:RadTab /></Tabs></telerik:RadTabStrip>
<asp:Label ID="lbldelitems" runat="server" />
<asp:CheckBox ID="chkdelitems" runat="server" />
<asp:Label ID="lblmanagement" runat="server" />
<asp:CheckBox ID="chkmanagement" runat="server" />
<asp:Label ID="lbladvanced" runat="server" />
<asp:CheckBox ID="chkadvanced" runat="server" />
<asp:Label ID="lblpagesize" runat="server" />
<asp:TextBox ID="txtpagesize" runat="server" />
<asp:Label ID="lblTitPaineis" runat="server" />
<asp:Label ID="lblpaineis" runat="server" />
<asp:CheckBox ID="chkShowProcess" runat="server" />
<asp:CheckBox ID="chkShowGroups" runat="server" />
<asp:CheckBox ID="chkShowUsers" runat="server" />
<asp:Label ID="lblCarregamento" runat="server" />
<asp:DropDownList ID="lstCarregamento" runat="server" />
<asp:Label ID="lblSearchType" runat="server" />
<asp:CheckBox ID="chkBasicSearch" runat="server" />
<asp:CheckBox ID="chkAdvancedSearch" runat="server" />
<asp:Button ID="btnok" runat="server" />
<input type="button" id="btncancel" runat="server" onclick="CancelEdit();" />
<telerik:RadMultiPage ID="configPages" runat="server"><telerik:RadPageView ID="Listagem" runat="server" /><telerik:RadPageView ID="Agrupamentos" runat="server" /><telerik:RadPageView ID="Filtros" runat="server" /></telerik:RadMultiPage>
</form>
</html>
