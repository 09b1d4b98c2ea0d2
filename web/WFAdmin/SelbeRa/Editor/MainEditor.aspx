<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.SelbeRa.UI.MainEditor" %>
<%@ Register Src="~/WFControls/TagHeadAdmin.ascx" TagPrefix="uc" TagName="TagHeadAdmin" %>
<%@ Register Src="~/WFAdmin/SelbeRa/Editor/Controls/dataFrame.ascx" TagPrefix="uc" TagName="DataFrame1" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<%@ Register Src="~/WFAdmin/SelbeRa/Editor/Controls/ConfigFrame.ascx" TagPrefix="uc" TagName="ConfigFrame" %>
<%@ Register Src="~/WFAdmin/SelbeRa/Editor/Controls/Form_Settings.ascx" TagPrefix="uc" TagName="FormSettings" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<!DOCTYPE html>
<html>
<head runat="server"><title></title><uc:TagHeadAdmin ID="TagHeadAdmin" runat="server" /></head>
<body>
<form id="form1" runat="server">
<asp:ScriptManager runat="server"><Scripts><asp:ScriptReference Path="/WFResources/Themes/js/wf-admin.js" /><asp:ScriptReference Path="/WFResources/Themes/js/selbera-editor.js" /></Scripts></asp:ScriptManager>
<asp:Literal ID="ltTitle" runat="server" />
<asp:Literal ID="ltName" runat="server" />
<asp:Literal ID="ltFormulas" runat="server" />
<asp:HyperLink ID="lnkInsertFormula" runat="server" />
<asp:UpdatePanel ID="updDataFormulas" runat="server"><ContentTemplate><uc:DataFrame1 ID="formulasFrame" runat="server" Formulas="true" /><asp:Button ID="btnRefreshFormulas" runat="server" style="display:none" /></ContentTemplate></asp:UpdatePanel>
<asp:Literal ID="ltData" runat="server" />
<asp:HyperLink ID="lnkInsertData" runat="server" />
<asp:UpdatePanel ID="updDataPanel" runat="server"><ContentTemplate><uc:DataFrame1 ID="dataSourcesFrame" runat="server" /><asp:Button ID="btnRefreshDataSources" runat="server" style="display:none" /></ContentTemplate></asp:UpdatePanel>
<telerik:RadTabStrip ID="tabPages" runat="server" />
<telerik:RadEditor ID="HTMLContent" runat="server" ToolsFile="/WFResources/FormsWeb/Editor/SelbeRaToolbar.xml" OnClientLoad="SelbeRaEditorLoad" />
<script type="text/javascript">var SelbeRaPageId = %%PAGEID%%;</script>
<asp:PlaceHolder ID="phEditorScripts" runat="server" />
<asp:UpdatePanel ID="updConfigs" runat="server"><ContentTemplate><uc:ConfigFrame ID="ConfigFrame" runat="server" /><asp:LinkButton ID="lnkConfigFrame" runat="server" /></ContentTemplate></asp:UpdatePanel>
<asp:LinkButton ID="lnkGenerate" runat="server" />
<asp:HyperLink ID="lnkTest" runat="server" />
<div id="liInsertPage" runat="server"></div>
<asp:LinkButton ID="lnkInsertPage" runat="server" />
<asp:LinkButton ID="lnkSettings" runat="server" />
<asp:UpdatePanel ID="uppFormInfo" runat="server"><ContentTemplate><uc:FormSettings ID="FormSettings" runat="server" /></ContentTemplate></asp:UpdatePanel>
<wf:WindowManager ID="EditWindow" runat="server" />
<telerik:RadWindow ID="EditDialog" runat="server" />
</form>
</body>
</html>
