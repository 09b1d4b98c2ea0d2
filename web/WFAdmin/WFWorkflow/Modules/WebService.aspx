<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.Modules.UI.WebService1" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<%@ Register Src="~/WFAdmin/WFWorkflow/Modules/OutputsByStatusCode.ascx" TagPrefix="uc" TagName="OutputsByStatusCode" %>
<html><head runat="server"><title></title></head><body><form id="form1" runat="server">
<asp:Label ID="lblModuleName" runat="server" />
<asp:Label ID="lblnome" runat="server" />
<asp:TextBox ID="txtnome" runat="server" />
<asp:RequiredFieldValidator ID="rfvName" runat="server" ControlToValidate="txtnome" />
<asp:Label ID="lblUrl" runat="server" />
<asp:TextBox ID="txtUrl" runat="server" />
<asp:RequiredFieldValidator ID="rfvUrl" runat="server" ControlToValidate="txtUrl" />
<asp:RegularExpressionValidator ID="rexUrl" runat="server" ControlToValidate="txtUrl" />
<asp:Panel ID="pnlUpload" runat="server" />
<asp:Label ID="lblWSDL" runat="server" />
<asp:ImageButton ID="btnExcluir" runat="server" />
<telerik:RadAsyncUpload ID="wsdlUpload" runat="server" />
<asp:Label ID="lblAutenticacaoWS" runat="server" />
<asp:RadioButtonList ID="rdlTipoAutenticacao" runat="server" />
<asp:Panel ID="pnlAuthentication" runat="server" />
<asp:Label ID="lblAutenticacaoUsuario" runat="server" />
<asp:RequiredFieldValidator ID="rfvUsuario" runat="server" ControlToValidate="txtUsuario" />
<asp:TextBox ID="txtUsuario" runat="server" />
<asp:Label ID="lblAutenticacaoSenha" runat="server" />
<asp:RequiredFieldValidator ID="rfvSenha" runat="server" ControlToValidate="txtSenha" />
<asp:TextBox ID="txtSenha" runat="server" />
<asp:CheckBox ID="chkUserAgent" runat="server" AutoPostBack="true" OnCheckedChanged="chkUserAgent_CheckedChanged" />
<asp:Label ID="lblConfigurarUserAgent" runat="server" />
<asp:Panel ID="pnlUserAgent" runat="server" />
<asp:Label ID="lblUserAgent" runat="server" />
<asp:TextBox ID="txtUserAgent" runat="server" />
<asp:Button ID="btnCheckUrl" runat="server" />
<div id="trMethods" runat="server"></div>
<asp:Label ID="lblMethodName" runat="server" />
<asp:DropDownList ID="ddlMethod" runat="server" />
<asp:Panel ID="pnlToggleXml" runat="server" />
<asp:CheckBox ID="chkNivelXml" runat="server" AutoPostBack="true" OnCheckedChanged="chkNivelXml_CheckedChanged" />
<asp:Label ID="lblAlterarNivelXml" runat="server" />
<asp:Panel ID="pnlNivelXml" runat="server" />
<asp:Label ID="lblNivelXml" runat="server" />
<asp:TextBox ID="txtNivelXml" runat="server" />
<asp:PlaceHolder ID="paramsConfig" runat="server" />
<asp:Panel ID="pnlparams" runat="server" />
<asp:Label ID="lblParams" runat="server" />
<asp:Label ID="lblParamsType" runat="server" />
<asp:Label ID="lblRun" runat="server" />
<asp:Label ID="lblTest" runat="server" />
<asp:Repeater ID="rptParams" runat="server" />
<asp:PlaceHolder ID="phResultConfig" runat="server" />
<asp:Literal ID="litReturn" runat="server" />
<asp:Label ID="lblResult" runat="server" />
<asp:TextBox ID="txtResult" runat="server" />
<asp:Button ID="btnTestWeb" runat="server" />
<asp:PlaceHolder ID="phResult" runat="server" />
<asp:Literal ID="litResult" runat="server" />
<asp:CheckBox ID="chkaddXML" runat="server" />
<asp:Literal ID="litAttAlias" runat="server" />
<asp:TextBox ID="txtAttachmentAlias" runat="server" />
<asp:RegularExpressionValidator ID="vlAlias" runat="server" ControlToValidate="txtAttachmentAlias" />
<asp:Button ID="btnDownload" runat="server" />
<uc:OutputsByStatusCode ID="serviceOutputs" runat="server" />
<asp:Button ID="btnOk" runat="server" />
<input type="button" id="btnCancel" runat="server" />
</form></body></html>
