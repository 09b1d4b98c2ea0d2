<%@ Page Language="C#" AutoEventWireup="false" Inherits="Lorvavex.Forms.UI.MainEditor" %>
<%@ Register Src="~/WFAdmin/LorvavexForms/Editor/Controls/ConfigFrame.ascx" TagPrefix="uc" TagName="ConfigFrame" %>
<%@ Register Src="~/WFAdmin/LorvavexForms/Editor/Controls/DataFrame.ascx" TagPrefix="uc" TagName="DataFrame1" %>
<%@ Register Src="~/WFAdmin/LorvavexForms/Editor/Controls/FormSettings.ascx" TagPrefix="uc" TagName="FormSettings" %>
<%@ Register Src="~/WFControls/TagHeadAdmin.ascx" TagPrefix="uc" TagName="TagHeadAdmin" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<!DOCTYPE html>
<html>
<head runat="server"><title></title><uc:TagHeadAdmin ID="TagHeadAdmin" runat="server" /></head>
<body>
<form id="form1" runat="server">
<asp:ScriptManager runat="server"><Scripts><asp:ScriptReference Path="/WFResources/Themes/js/wf-admin.js" /><asp:ScriptReference Path="/WFResources/Themes/js/forms-editor.js" /></Scripts></asp:ScriptManager>
<asp:PlaceHolder ID="phStyles" runat="server" />
<div class="wf-designer forms-designer">
<h1><asp:Literal ID="ltTitle" runat="server" />: <asp:Literal ID="ltName" runat="server" /></h1>
<menu id="toolbar"><div class="content">
<asp:UpdatePanel ID="pnlToolbar" runat="server"><ContentTemplate>
<asp:LinkButton ID="lnkRefresh" runat="server" Text="&#8635;" />
<asp:LinkButton ID="lnkCompile" runat="server" />
<asp:LinkButton ID="lnkView" runat="server" />
<asp:LinkButton ID="lnkTest" runat="server" />
<asp:HyperLink ID="lnkSettings" runat="server" />
<div id="formSettings" style="display:none"><uc:FormSettings ID="FormSettings" runat="server" /></div>
<asp:Button ID="btnRefreshToolbar" runat="server" style="display:none" CausesValidation="false" />
</ContentTemplate></asp:UpdatePanel>
<div class="formulas"><asp:Literal ID="ltFormulas" runat="server" /> <asp:HyperLink ID="lnkInsertFormula" runat="server" />
<asp:UpdatePanel ID="pnlFormulas" runat="server"><ContentTemplate>
<uc:DataFrame1 ID="formulasFrame" runat="server" IsFormulaContent="true" />
<asp:Button ID="btnRefreshFormulas" runat="server" style="display:none" CausesValidation="false" />
</ContentTemplate></asp:UpdatePanel></div>
<div class="data-sources"><asp:Literal ID="ltData" runat="server" /> <asp:HyperLink ID="lnkInsertData" runat="server" />
<asp:UpdatePanel ID="pnlDataSources" runat="server"><ContentTemplate>
<uc:DataFrame1 ID="dataSourcesFrame" runat="server" />
<asp:Button ID="btnRefreshDataSources" runat="server" style="display:none" CausesValidation="false" />
</ContentTemplate></asp:UpdatePanel></div>
</div></menu>
<telerik:RadEditor ID="HTMLContent" runat="server" />
<asp:HiddenField ID="hidFormId" runat="server" />
<asp:PlaceHolder ID="phEditorScripts" runat="server" />
<asp:UpdatePanel ID="pnlFieldConfigs" runat="server"><ContentTemplate>
<uc:ConfigFrame ID="ConfigFrame" runat="server" />
<asp:Button ID="btnRefreshFieldConfigs" runat="server" style="display:none" CausesValidation="false" />
</ContentTemplate></asp:UpdatePanel>
</div>
<wf:WindowManager ID="EditWindow" runat="server" />
<telerik:RadWindow ID="EditDialog" runat="server" Width="900" Height="600" />
</form>
</body>
</html>
