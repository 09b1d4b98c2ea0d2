<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.Modules.UI.RestApiConfig" %>
<%@ Register Src="~/WFAdmin/WFWorkflow/Modules/RestApiParameters.ascx" TagPrefix="uc" TagName="RestApiParameters" %>
<%@ Register Src="~/WFAdmin/WFWorkflow/Modules/RestApiHeaders.ascx" TagPrefix="uc" TagName="RestApiHeaders" %>
<%@ Register Src="~/WFAdmin/WFWorkflow/Modules/OutputsByStatusCode.ascx" TagPrefix="uc" TagName="OutputsByStatusCode" %>
<html><head runat="server"><script type="text/javascript" src="../../../WFResources/Themes/js/wf-admin.js"></script><title></title></head><body><form id="form1" runat="server">
<asp:HiddenField ID="hdApiResult" runat="server" />
<asp:Label ID="lblModuleName" runat="server" />
<asp:Literal ID="litMainInfo" runat="server" />
<asp:Literal ID="litName" runat="server" />
<asp:TextBox ID="txtName" runat="server" />
<asp:Literal ID="litMethod" runat="server" />
<asp:DropDownList ID="ddlMethod" runat="server" />
<asp:TextBox ID="txtMethod" runat="server" />
<asp:CustomValidator ID="MethodValidation" runat="server" OnServerValidate="MethodValidation_ServerValidate" ErrorMessage="Method" />
<asp:TextBox ID="txtUrl" runat="server" />
<asp:Label ID="lblAutenticacao" runat="server" />
<asp:RadioButtonList ID="rdlTipoAutenticacao" runat="server" AutoPostBack="true"><asp:ListItem Value="0" Selected="True" /><asp:ListItem Value="1" /><asp:ListItem Value="2" /></asp:RadioButtonList>
<asp:Panel ID="pnlAuthentication" runat="server">
<asp:Label ID="lblAutenticacaoUsuario" runat="server" />
<asp:RequiredFieldValidator ID="rfvUsuario" runat="server" ControlToValidate="txtUsuario" />
<asp:TextBox ID="txtUsuario" runat="server" />
<asp:Label ID="lblAutenticacaoSenha" runat="server" />
<asp:RequiredFieldValidator ID="rfvSenha" runat="server" ControlToValidate="txtSenha" />
<asp:TextBox ID="txtSenha" runat="server" />
</asp:Panel>
<asp:Panel ID="pnlCertificate" runat="server">
<asp:Label ID="lblCertificate" runat="server" />
<asp:DropDownList ID="ddlCertificates" runat="server" />
<asp:RequiredFieldValidator ID="rfvCertificate" runat="server" ControlToValidate="ddlCertificates" />
</asp:Panel>
<asp:Literal ID="litReqType" runat="server" />
<asp:DropDownList ID="ddlRequestContentType" runat="server" />
<asp:TextBox ID="txtRequestContentType" runat="server" />
<asp:CustomValidator ID="ReqTypeValidation" runat="server" OnServerValidate="ReqTypeValidation_ServerValidate" ErrorMessage="Content type" />
<uc:RestApiParameters ID="restParameters" runat="server" />
<asp:Literal ID="litContent" runat="server" />
<asp:TextBox ID="txtContent" runat="server" TextMode="MultiLine" />
<uc:RestApiHeaders ID="restHeaders" runat="server" />
<asp:Literal ID="litRetorno" runat="server" />
<asp:Literal ID="litReturnFmt" runat="server" />
<asp:DropDownList ID="ddlResultType" runat="server" />
<asp:PlaceHolder ID="phResultConfig" runat="server">
<asp:CheckBox ID="chkResult" runat="server" AutoPostBack="true" />
<asp:PlaceHolder ID="phMockDef" runat="server">
<asp:Label ID="lblResult" runat="server" />
<asp:TextBox ID="txtResult" runat="server" TextMode="MultiLine" />
<asp:RequiredFieldValidator ID="reqResult" runat="server" ControlToValidate="txtResult" ErrorMessage="*" />
</asp:PlaceHolder>
</asp:PlaceHolder>
<asp:Button ID="btnTest" runat="server" OnClick="Test_Click" />
<asp:ValidationSummary ID="valSummary" runat="server" />
<asp:PlaceHolder ID="phResult" runat="server">
<asp:Literal ID="litResult" runat="server" />
<asp:CheckBox ID="chkaddXML" runat="server" />
<asp:Literal ID="litAttAlias" runat="server" />
<asp:TextBox ID="txtAttachmentAlias" runat="server" />
<asp:RegularExpressionValidator ID="vlAlias" runat="server" ControlToValidate="txtAttachmentAlias" ValidationExpression="[A-Za-z_][A-Za-z0-9_.\-]*" />
<asp:Button ID="btnDownload" runat="server" CausesValidation="false" />
</asp:PlaceHolder>
<uc:OutputsByStatusCode ID="serviceOutputs" runat="server" />
<asp:Button ID="btnOK" runat="server" OnClick="Ok_Click" />
<asp:Button ID="btnCancel" runat="server" CausesValidation="false" OnClientClick="CancelEdit(); return false;" />
</form></body></html>
