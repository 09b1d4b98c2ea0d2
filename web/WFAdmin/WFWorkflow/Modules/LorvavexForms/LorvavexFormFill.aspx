<%@ Page Language="C#" AutoEventWireup="false" Inherits="Lorvavex.Forms.UI.LorvavexFormFill1" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<%@ Register TagPrefix="wfs" Namespace="DrataVia.WFWorkflow.Services.UI" Assembly="DrataVia.WFWorkflow.Services" %>
<!DOCTYPE html>
<html>
<head runat="server"><title></title></head>
<body>
<form id="form1" runat="server">
<asp:ScriptManager runat="server" />
<asp:Label ID="lblModuleName" runat="server" />
<telerik:RadTabStrip ID="tsConfig" runat="server"><Tabs><telerik:RadTab ID="tbForm" runat="server" /><telerik:RadTab ID="tbFiller" runat="server" /><telerik:RadTab ID="tbMessage" runat="server" /></Tabs></telerik:RadTabStrip>
<telerik:RadMultiPage ID="mpConfig" runat="server">
<telerik:RadPageView ID="pagForm" runat="server">
<asp:Label ID="lblFormSel" runat="server" />
<asp:DropDownList ID="ddlForms" runat="server" />
<asp:HyperLink ID="lnkNewForm" runat="server" />
<asp:PlaceHolder ID="phSelDIVs" runat="server" />
<asp:Label ID="lblShowdivs" runat="server" />
<asp:CheckBoxList ID="chkShowDIVs" runat="server" />
<asp:Label ID="lblDisableDivs" runat="server" />
<asp:CheckBoxList ID="chkDisableDivs" runat="server" />
<asp:CheckBox ID="chkChangeAlias" runat="server" />
<asp:Panel ID="pnlAttName" runat="server" />
<asp:Label ID="lblAlias" runat="server" />
<asp:TextBox ID="txtAlias" runat="server" />
<asp:RegularExpressionValidator ID="vlAlias" runat="server" ControlToValidate="chkChangeAlias" ValidationExpression=".*" />
<asp:Label ID="lblItemOpen" runat="server" />
<asp:DropDownList ID="ddlItemOpen" runat="server" />
<asp:Panel ID="pnlItemId" runat="server" />
<asp:Label ID="lblItemId" runat="server" />
<wfs:LorvavexValuePicker ID="ddlItemId" runat="server" />
<asp:CheckBox ID="chkUpdateParent" runat="server" />
<asp:Label ID="lblAccess" runat="server" />
<wf:AccessList ID="listaacesso" runat="server" />
<asp:Panel ID="pnlPartial" runat="server" />
<asp:CheckBox ID="chkPartial" runat="server" />
<asp:CheckBox ID="chkSavePDF" runat="server" />
<asp:CheckBox ID="chkAddMessage" runat="server" />
</telerik:RadPageView>
<telerik:RadPageView ID="pagFiller" runat="server">
<asp:CheckBox ID="chkFillOnly" runat="server" />
<asp:HiddenField ID="hidEditAlias" runat="server" />
<asp:Label ID="lblEditTitle" runat="server" />
<asp:DropDownList ID="ddlFormFields" runat="server" />
<wfs:LorvavexValuePicker ID="ddlFillValue" runat="server" />
<asp:Button ID="btnAdd" runat="server" />
<asp:Button ID="btnCancelEdit" runat="server" />
<asp:Repeater ID="rptFields" runat="server"><ItemTemplate><asp:Literal ID="litField" runat="server" /><asp:Literal ID="litValue" runat="server" /><asp:Label ID="lblFieldName" runat="server" /><asp:Image ID="imgIcon" runat="server" /><asp:Label ID="lblFieldValue" runat="server" /><asp:ImageButton ID="editField" runat="server" /><asp:ImageButton ID="removeField" runat="server" /></ItemTemplate></asp:Repeater>
</telerik:RadPageView>
<telerik:RadPageView ID="pagMessage" runat="server">
<asp:CheckBox ID="chkStartWithForm" runat="server" />
<asp:CheckBox ID="chkFormTabFirst" runat="server" />
<asp:Label ID="lblTabTextForm" runat="server" />
<asp:TextBox ID="txtFormTabTitle" runat="server" />
<asp:Label ID="lblTabTextMsg" runat="server" />
<asp:TextBox ID="txtMessageTabTitle" runat="server" />
<wfs:LorvavexHTMLEditor ID="htmlMessage" runat="server" />
<asp:Button ID="btnok" runat="server" />
<input type="button" id="btncancel" runat="server" />
</telerik:RadPageView>
</telerik:RadMultiPage>
</form>
</body>
</html>
