<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.Modules.UI.Arquivo" %>
<%@ Register TagPrefix="wfs" Namespace="DrataVia.WFWorkflow.Services.UI" Assembly="DrataVia.WFWorkflow.Services" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<html><head runat="server"><script type="text/javascript" src="../../../WFResources/Themes/js/wf-admin.js"></script><title></title></head><body><form id="form1" runat="server">
<asp:ScriptManager ID="ScriptManager1" runat="server" />
<asp:Label ID="lblModuleName" runat="server" />
<asp:Label ID="lblnome" runat="server" />
<asp:TextBox ID="txtnome" runat="server" />
<asp:RequiredFieldValidator ID="obrnome" runat="server" ControlToValidate="txtnome" />
<asp:Label ID="lblalias" runat="server" />
<asp:TextBox ID="txtalias" runat="server" />
<asp:Label ID="lbltexto" runat="server" />
<wfs:LorvavexHTMLEditor ID="HTMLContent" runat="server" />
<asp:Label ID="lblacesso" runat="server" />
<wf:AccessList ID="listaacesso" runat="server" />
<asp:Label ID="lblext" runat="server" />
<asp:TextBox ID="txtext" runat="server" />
<asp:Label ID="lbldynamic" runat="server" />
<asp:CheckBox ID="chkUseUploadAsFallback" runat="server" />
<asp:Label ID="lblpath" runat="server" />
<wfs:LorvavexContextList ID="ddlPath" runat="server" />
<asp:Label ID="lblBase64" runat="server" />
<wfs:LorvavexContextList ID="ddlBase64Content" runat="server" />
<asp:Label ID="lblbase64filename" runat="server" />
<asp:TextBox ID="txtbase64FileName" runat="server" />
<asp:Button ID="btnok" runat="server" />
<input type="button" id="btncancel" runat="server" />
</form></body></html>
