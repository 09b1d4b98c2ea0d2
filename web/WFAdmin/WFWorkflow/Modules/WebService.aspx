<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.Modules.UI.WebService1" ViewStateEncryptionMode="Always" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<%@ Register TagPrefix="wfs" Namespace="DrataVia.WFWorkflow.Services.UI" Assembly="DrataVia.WFWorkflow.Services" %>
<%@ Register Src="~/WFAdmin/WFWorkflow/Modules/OutputsByStatusCode.ascx" TagPrefix="uc" TagName="OutputsByStatusCode" %>
<html><head runat="server"><script type="text/javascript" src="../../../WFResources/Themes/js/wf-admin.js"></script><title></title></head><body><form id="form1" runat="server">
<asp:Label ID="lblModuleName" runat="server" />
<asp:Label ID="lblnome" runat="server" />
<asp:TextBox ID="txtnome" runat="server" />
<asp:RequiredFieldValidator ID="rfvName" runat="server" ControlToValidate="txtnome" />
<asp:Label ID="lblUrl" runat="server" />
<asp:TextBox ID="txtUrl" runat="server" />
<asp:RequiredFieldValidator ID="rfvUrl" runat="server" ControlToValidate="txtUrl" />
<asp:RegularExpressionValidator ID="rexUrl" runat="server" ControlToValidate="txtUrl" ValidationExpression="https?://\S+" />
<asp:Panel ID="pnlUpload" runat="server">
<asp:Label ID="lblWSDL" runat="server" />
<asp:ImageButton ID="btnExcluir" runat="server" />
<telerik:RadAsyncUpload ID="wsdlUpload" runat="server" />
</asp:Panel>
<asp:Label ID="lblAutenticacaoWS" runat="server" />
<asp:RadioButtonList ID="rdlTipoAutenticacao" runat="server" AutoPostBack="true"><asp:ListItem Value="0" Selected="True" /><asp:ListItem Value="1" /><asp:ListItem Value="2" /><asp:ListItem Value="3" /></asp:RadioButtonList>
<asp:Panel ID="pnlAuthentication" runat="server" Visible="false">
<asp:Label ID="lblAutenticacaoUsuario" runat="server" />
<asp:RequiredFieldValidator ID="rfvUsuario" runat="server" ControlToValidate="txtUsuario" Enabled="false" />
<asp:TextBox ID="txtUsuario" runat="server" />
<asp:Label ID="lblAutenticacaoSenha" runat="server" />
<asp:RequiredFieldValidator ID="rfvSenha" runat="server" ControlToValidate="txtSenha" Enabled="false" />
<asp:TextBox ID="txtSenha" runat="server" TextMode="Password" />
</asp:Panel>
<asp:CheckBox ID="chkUserAgent" runat="server" AutoPostBack="true" OnCheckedChanged="chkUserAgent_CheckedChanged" />
<asp:Label ID="lblConfigurarUserAgent" runat="server" />
<asp:Panel ID="pnlUserAgent" runat="server" Visible="false">
<asp:Label ID="lblUserAgent" runat="server" />
<asp:TextBox ID="txtUserAgent" runat="server" />
</asp:Panel>
<asp:Button ID="btnCheckUrl" runat="server" />
<div id="trMethods" runat="server" visible="false">
<asp:Label ID="lblMethodName" runat="server" />
<asp:DropDownList ID="ddlMethod" runat="server" AutoPostBack="true" />
<asp:Panel ID="pnlToggleXml" runat="server" Visible="false">
<asp:CheckBox ID="chkNivelXml" runat="server" AutoPostBack="true" OnCheckedChanged="chkNivelXml_CheckedChanged" />
<asp:Label ID="lblAlterarNivelXml" runat="server" />
</asp:Panel>
<asp:Panel ID="pnlNivelXml" runat="server" Visible="false">
<asp:Label ID="lblNivelXml" runat="server" />
<asp:TextBox ID="txtNivelXml" runat="server" />
</asp:Panel>
</div>
<asp:PlaceHolder ID="paramsConfig" runat="server" Visible="false">
<asp:Panel ID="pnlparams" runat="server">
<table><tr><th><asp:Label ID="lblParams" runat="server" /></th><th><asp:Label ID="lblParamsType" runat="server" /></th><th><asp:Label ID="lblRun" runat="server" /></th><th><asp:Label ID="lblTest" runat="server" /></th></tr>
<asp:Repeater ID="rptParams" runat="server">
<ItemTemplate><tr><td><asp:TextBox ID="txtParName" runat="server" ReadOnly="true" /></td><td><asp:Label ID="lblParType" runat="server" /></td><td><wfs:LorvavexContextList ID="ddlParValue" runat="server" /></td><td><asp:TextBox ID="txtParTestValue" runat="server" /></td></tr></ItemTemplate>
</asp:Repeater>
</table>
</asp:Panel>
<asp:PlaceHolder ID="phResultConfig" runat="server">
<asp:Literal ID="litReturn" runat="server" />
<asp:Label ID="lblResult" runat="server" />
<asp:TextBox ID="txtResult" runat="server" TextMode="MultiLine" />
</asp:PlaceHolder>
<asp:Button ID="btnTestWeb" runat="server" />
<asp:PlaceHolder ID="phResult" runat="server">
<asp:Literal ID="litResult" runat="server" />
<asp:CheckBox ID="chkaddXML" runat="server" />
<asp:Literal ID="litAttAlias" runat="server" />
<asp:TextBox ID="txtAttachmentAlias" runat="server" />
<asp:RegularExpressionValidator ID="vlAlias" runat="server" ControlToValidate="txtAttachmentAlias" ValidationExpression="[A-Za-z_][A-Za-z0-9_.\-]*" />
<asp:Button ID="btnDownload" runat="server" CausesValidation="false" />
</asp:PlaceHolder>
</asp:PlaceHolder>
<uc:OutputsByStatusCode ID="serviceOutputs" runat="server" />
<asp:Button ID="btnOk" runat="server" />
<input type="button" id="btnCancel" runat="server" />
</form></body></html>
