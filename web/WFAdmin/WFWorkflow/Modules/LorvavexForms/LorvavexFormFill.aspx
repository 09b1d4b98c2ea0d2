<%@ Page Language="C#" AutoEventWireup="false" Inherits="Lorvavex.Forms.UI.LorvavexFormFill1" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<%@ Register TagPrefix="wfs" Namespace="DrataVia.WFWorkflow.Services.UI" Assembly="DrataVia.WFWorkflow.Services" %>
<!DOCTYPE html>
<html>
<head runat="server"><title></title></head>
<body>
<form id="form1" runat="server">
<asp:ScriptManager runat="server"><Scripts><asp:ScriptReference Path="/WFResources/Themes/js/wf-admin.js" /></Scripts></asp:ScriptManager>
<asp:Label ID="lblModuleName" runat="server" />
<telerik:RadTabStrip ID="tsConfig" runat="server" MultiPageID="mpConfig" SelectedIndex="0"><Tabs><telerik:RadTab ID="tbForm" runat="server" /><telerik:RadTab ID="tbFiller" runat="server" /><telerik:RadTab ID="tbMessage" runat="server" /></Tabs></telerik:RadTabStrip>
<telerik:RadMultiPage ID="mpConfig" runat="server" SelectedIndex="0">
<telerik:RadPageView ID="pagForm" runat="server">
<asp:Label ID="lblFormSel" runat="server" />
<asp:DropDownList ID="ddlForms" runat="server" AutoPostBack="true" />
<asp:HyperLink ID="lnkNewForm" runat="server" />
<asp:PlaceHolder ID="phSelDIVs" runat="server">
<asp:Label ID="lblShowdivs" runat="server" />
<asp:CheckBoxList ID="chkShowDIVs" runat="server" />
<asp:Label ID="lblDisableDivs" runat="server" />
<asp:CheckBoxList ID="chkDisableDivs" runat="server" />
</asp:PlaceHolder>
<asp:CheckBox ID="chkChangeAlias" runat="server" AutoPostBack="true" />
<asp:Panel ID="pnlAttName" runat="server">
<asp:Label ID="lblAlias" runat="server" />
<asp:TextBox ID="txtAlias" runat="server" />
<asp:RegularExpressionValidator ID="vlAlias" runat="server" ControlToValidate="txtAlias" ValidationExpression="[A-Za-z0-9_]+" />
</asp:Panel>
<asp:Label ID="lblItemOpen" runat="server" />
<asp:DropDownList ID="ddlItemOpen" runat="server" AutoPostBack="true" />
<asp:Panel ID="pnlItemId" runat="server">
<asp:Label ID="lblItemId" runat="server" />
<wfs:LorvavexValuePicker ID="ddlItemId" runat="server" />
</asp:Panel>
<asp:CheckBox ID="chkUpdateParent" runat="server" />
<asp:Label ID="lblAccess" runat="server" />
<wf:AccessList ID="listaacesso" runat="server" />
<asp:Panel ID="pnlPartial" runat="server">
<asp:CheckBox ID="chkPartial" runat="server" />
</asp:Panel>
<asp:CheckBox ID="chkSavePDF" runat="server" />
<asp:CheckBox ID="chkAddMessage" runat="server" AutoPostBack="true" />
</telerik:RadPageView>
<telerik:RadPageView ID="pagFiller" runat="server">
<asp:CheckBox ID="chkFillOnly" runat="server" />
<asp:HiddenField ID="hidEditAlias" runat="server" />
<asp:Label ID="lblEditTitle" runat="server" />
<asp:DropDownList ID="ddlFormFields" runat="server" />
<wfs:LorvavexValuePicker ID="ddlFillValue" runat="server" />
<asp:Button ID="btnAdd" runat="server" />
<asp:Button ID="btnCancelEdit" runat="server" />
<asp:Repeater ID="rptFields" runat="server"><HeaderTemplate><table><tr><th><asp:Literal ID="litField" runat="server" /></th><th><asp:Literal ID="litValue" runat="server" /></th><th></th></tr></HeaderTemplate><ItemTemplate><tr><td><asp:Label ID="lblFieldName" runat="server" /></td><td><asp:Image ID="imgIcon" runat="server" /><asp:Label ID="lblFieldValue" runat="server" /></td><td><asp:ImageButton ID="editField" runat="server" AlternateText="edit" /><asp:ImageButton ID="removeField" runat="server" AlternateText="x" /></td></tr></ItemTemplate><FooterTemplate></table></FooterTemplate></asp:Repeater>
</telerik:RadPageView>
<telerik:RadPageView ID="pagMessage" runat="server">
<asp:CheckBox ID="chkStartWithForm" runat="server" />
<asp:CheckBox ID="chkFormTabFirst" runat="server" />
<asp:Label ID="lblTabTextForm" runat="server" />
<asp:TextBox ID="txtFormTabTitle" runat="server" />
<asp:Label ID="lblTabTextMsg" runat="server" />
<asp:TextBox ID="txtMessageTabTitle" runat="server" />
<wfs:LorvavexHTMLEditor ID="htmlMessage" runat="server" />
</telerik:RadPageView>
</telerik:RadMultiPage>
<asp:Button ID="btnok" runat="server" />
<input type="button" id="btncancel" runat="server" />
</form>
</body>
</html>
