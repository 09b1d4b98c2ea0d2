<%@ Page Language="C#" AutoEventWireup="false" EnableEventValidation="false" Inherits="DrataVia.ValdaRex.UI.roottemplate" %>
<%@ Register Src="~/WFControls/Tutorial.ascx" TagPrefix="uc" TagName="Tutorial" %>
<%@ Register TagPrefix="WFC" Namespace="DrataVia.ValdaRex.Controls.Content" Assembly="DrataVia.ValdaRex.Controls" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<!DOCTYPE html>
<html>
<head runat="server"><link rel="stylesheet" type="text/css" href="/theme/styles" /><script type="text/javascript" src="/theme/html5"></script><script type="text/javascript" src="/theme/scripts"></script></head>
<body>
<form runat="server">
<asp:ScriptManager ID="ScriptManager1" runat="server"><Scripts><asp:ScriptReference Path="/WFResources/Themes/js/wf-admin.js" /></Scripts></asp:ScriptManager>
<WFC:Manager ID="WFManager" runat="server" />
<uc:Tutorial ID="Tutorial" runat="server" />
<WFC:PageBanner ID="WFPageBanner" runat="server" />
<WFC:Repository ID="Top" runat="server" />
<WFC:Repository ID="Left" runat="server" />
<WFC:Repository ID="Main" runat="server" />
<WFC:Repository ID="Bottom" runat="server" />
<telerik:RadWindow ID="BaseWindow" runat="server" />
<wf:Menu ID="MainMenu" runat="server" />
</form>
</body>
</html>
