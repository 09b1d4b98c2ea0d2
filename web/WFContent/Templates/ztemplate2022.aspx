<%@ Page Language="C#" AutoEventWireup="false" EnableEventValidation="false" Inherits="DrataVia.ValdaRex.UI.newtemplate" %>
<%@ Register Src="~/WFControls/Tutorial.ascx" TagPrefix="uc" TagName="Tutorial" %>
<%@ Register TagPrefix="WFC" Namespace="DrataVia.ValdaRex.Controls.Content" Assembly="DrataVia.ValdaRex.Controls" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<!DOCTYPE html>
<html>
<head runat="server"><link rel="stylesheet" type="text/css" href="/theme/styles" /><script type="text/javascript" src="/theme/html5"></script><script type="text/javascript" src="/theme/scripts"></script></head>
<body>
<form runat="server">
<asp:ScriptManager ID="ScriptManager1" runat="server"><Scripts><asp:ScriptReference Path="/WFResources/Themes/js/wf-admin.js" /></Scripts></asp:ScriptManager>
<WFC:Manager ID="WFManager" runat="server" />
<uc:Tutorial ID="Tutorial" runat="server" />
<div id="registrationmodal" runat="server" class="modal"><asp:UpdatePanel ID="pnlRegistration" runat="server"><ContentTemplate><WFC:Registration ID="WFRegistration" runat="server" /></ContentTemplate></asp:UpdatePanel></div>
<WFC:PageBanner ID="WFPageBanner" runat="server" />
<img id="imagelogo" runat="server" />
<img id="imagelogo2" runat="server" />
<asp:PlaceHolder ID="phUserInfo" runat="server">
<img id="imgUser" runat="server" />
<asp:Label ID="nomedapessoalabel" runat="server" />
<a href="javascript:modalController.openModal('registrationmodal')"><asp:Label ID="meudadosbutton" runat="server" /></a>
<label for="WFPageBanner_CTWFPageBanner_btlogoff"><asp:Label ID="logoffbutton" runat="server" /></label>
<a href="/"><asp:Label ID="portalbuttonlabel" runat="server" /></a>
<a href="/WFAdmin/adminpage.aspx"><asp:Label ID="studiobuttonlabel" runat="server" /></a>
<label for="WFPageBanner_CTWFPageBanner_btnedit"><asp:Label ID="editarportallabel" runat="server" /></label>
</asp:PlaceHolder>
<WFC:Repository ID="Top" runat="server" />
<WFC:Repository ID="Left" runat="server" />
<WFC:Repository ID="Main" runat="server" />
<WFC:Repository ID="Bottom" runat="server" />
<asp:PlaceHolder ID="phWorkflow" runat="server" />
<wf:Menu ID="MainMenu" runat="server" />
</form>
</body>
</html>
