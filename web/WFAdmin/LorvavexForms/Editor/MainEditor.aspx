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
<asp:ScriptManager runat="server" />
<asp:PlaceHolder ID="phStyles" runat="server" />
<asp:LinkButton ID="lnkRefresh" runat="server" />
<asp:Literal ID="ltTitle" runat="server" />
<asp:Literal ID="ltName" runat="server" />
<asp:Literal ID="ltFormulas" runat="server" />
<asp:HyperLink ID="lnkInsertFormula" runat="server" />
<asp:UpdatePanel ID="pnlFormulas" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
<uc:DataFrame1 ID="formulasFrame" runat="server" />
<asp:Button ID="btnRefreshFormulas" runat="server" />
<asp:Literal ID="ltData" runat="server" />
<asp:HyperLink ID="lnkInsertData" runat="server" />
<asp:UpdatePanel ID="pnlDataSources" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
<uc:DataFrame1 ID="dataSourcesFrame" runat="server" />
<asp:Button ID="btnRefreshDataSources" runat="server" />
<telerik:RadEditor ID="HTMLContent" runat="server" />
<asp:HiddenField ID="hidFormId" runat="server" />
<asp:PlaceHolder ID="phEditorScripts" runat="server" />
<asp:UpdatePanel ID="pnlFieldConfigs" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
<uc:ConfigFrame ID="ConfigFrame" runat="server" />
<asp:Button ID="btnRefreshFieldConfigs" runat="server" />
<asp:UpdatePanel ID="pnlToolbar" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
<asp:LinkButton ID="lnkCompile" runat="server" />
<asp:LinkButton ID="lnkView" runat="server" />
<asp:LinkButton ID="lnkTest" runat="server" />
<asp:HyperLink ID="lnkSettings" runat="server" />
<uc:FormSettings ID="FormSettings" runat="server" />
<asp:Button ID="btnRefreshToolbar" runat="server" />
<wf:WindowManager ID="EditWindow" runat="server" />
<telerik:RadWindow ID="EditDialog" runat="server" />
</form>
</body>
</html>
