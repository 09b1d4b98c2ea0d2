<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.SelbeRa.UI.ConfigDataSources" %>
<%@ Register Src="~/WFAdmin/SelbeRa/Editor/Controls/RestApiHeaders.ascx" TagPrefix="uc" TagName="RestApiHeaders" %>
<%@ Register Src="~/WFAdmin/SelbeRa/Editor/Controls/OutputsByStatusCode.ascx" TagPrefix="uc" TagName="OutputsByStatusCode" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<!DOCTYPE html>
<html>
<head runat="server"><title></title></head>
<body>
<form id="form1" runat="server">
<asp:ScriptManager runat="server" />
<asp:Panel ID="pnlCertificate" runat="server" />
<asp:Label ID="lblCertificate" runat="server" />
<asp:DropDownList ID="ddlCertificates" runat="server" />
<asp:RequiredFieldValidator ID="rfvCertificate" runat="server" ControlToValidate="ddlCertificates" />
<asp:Literal ID="litMethod" runat="server" />
<asp:DropDownList ID="ddlMethod" runat="server" />
<asp:TextBox ID="txtMethod" runat="server" />
<asp:CustomValidator ID="MethodValidation" runat="server" />
<asp:Label ID="lblUrlRest" runat="server" />
<asp:TextBox ID="txtUrlRest" runat="server" />
<asp:Literal ID="litReqType" runat="server" />
<asp:DropDownList ID="ddlRequestContentType" runat="server" />
<asp:TextBox ID="txtRequestContentType" runat="server" />
<asp:CustomValidator ID="ReqTypeValidation" runat="server" />
<asp:Literal ID="litParameters" runat="server" />
<asp:Button ID="btnAdd" runat="server" />
<asp:Literal ID="litParameter" runat="server" />
<asp:Literal ID="litValue" runat="server" />
<asp:Literal ID="litContext" runat="server" />
<asp:Literal ID="litTestValue" runat="server" />
<asp:Repeater ID="rptItems" runat="server" />
<asp:Literal ID="litContent" runat="server" />
<asp:TextBox ID="txtContent" runat="server" />
<uc:RestApiHeaders ID="restHeaders" runat="server" />
<asp:Literal ID="litRetorno" runat="server" />
<asp:Literal ID="litReturnFmt" runat="server" />
<asp:DropDownList ID="ddlResultType" runat="server" />
<asp:PlaceHolder ID="phResult" runat="server" />
<asp:Literal ID="litResult" runat="server" />
<uc:OutputsByStatusCode ID="serviceOutputs" runat="server" />
<asp:Label ID="lblMethodsRest" runat="server" />
<asp:DropDownList ID="lstMethodsRest" runat="server" />
<asp:RequiredFieldValidator ID="rfvMethodsRest" runat="server" ControlToValidate="lstMethodsRest" />
<asp:PlaceHolder ID="ParametrosSaidaRest" runat="server" />
<asp:Literal ID="lblParamSaidaRest" runat="server" />
<asp:Label ID="lblCamposRest" runat="server" />
<asp:Button ID="btnTestRest" runat="server" />
<asp:Button ID="btnOKRest" runat="server" />
<asp:Button ID="btnCancelRest" runat="server" />
<asp:Label ID="lblFormatRest" runat="server" />
<asp:PlaceHolder ID="pnlWEB" runat="server" />
<asp:Literal ID="lblSubTitleWEB" runat="server" />
<asp:Label ID="lblAutenticacaoWS" runat="server" />
<asp:RadioButtonList ID="rdlTipoAutenticacao" runat="server" />
<asp:Panel ID="pnlAuthentication" runat="server" />
<asp:Label ID="lblAutenticacaoUsuario" runat="server" />
<asp:RequiredFieldValidator ID="rfvUsuario" runat="server" ControlToValidate="txtUsuario" />
<asp:TextBox ID="txtUsuario" runat="server" />
<asp:Label ID="lblAutenticacaoSenha" runat="server" />
<asp:RequiredFieldValidator ID="rfvSenha" runat="server" ControlToValidate="txtSenha" />
<asp:TextBox ID="txtSenha" runat="server" />
<asp:CheckBox ID="chkUserAgent" runat="server" />
<asp:Label ID="lblConfigurarUserAgent" runat="server" />
<asp:Panel ID="pnlUserAgent" runat="server" />
<asp:Label ID="lblUserAgent" runat="server" />
<asp:TextBox ID="txtUserAgent" runat="server" />
<asp:Label ID="lblUrlWeb" runat="server" />
<asp:TextBox ID="txtUrlWeb" runat="server" />
<asp:Button ID="btnSearchWeb" runat="server" />
<asp:Label ID="lblMethodsWeb" runat="server" />
<asp:DropDownList ID="lstMethodsWeb" runat="server" />
<asp:RequiredFieldValidator ID="rfvMethodsWeb" runat="server" ControlToValidate="lstMethodsWeb" />
<asp:Panel ID="pnlToggleNivelXml" runat="server" />
<asp:CheckBox ID="chkNivelXml" runat="server" />
<asp:Label ID="lblAlterarNivelXml" runat="server" />
<asp:Panel ID="pnlNivelXml" runat="server" />
<asp:Label ID="lblNivelXml" runat="server" />
<asp:TextBox ID="txtNivelXml" runat="server" />
<asp:PlaceHolder ID="pnlInsert" runat="server" />
<asp:Button ID="btnInserirSQL" runat="server" />
<asp:Button ID="btnInserirXML" runat="server" />
<asp:Button ID="btnInsertForm" runat="server" />
<asp:Button ID="btnInserirFormula" runat="server" />
<asp:Button ID="btnInserirWEB" runat="server" />
<asp:Button ID="btnInserirRest" runat="server" />
<asp:PlaceHolder ID="pnlSQL" runat="server" />
<asp:Literal ID="lblSubTitleSql" runat="server" />
<asp:Label ID="lblconnection" runat="server" />
<asp:DropDownList ID="lstconnection" runat="server" />
<asp:Label ID="lblprocname" runat="server" />
<asp:TextBox ID="txtprocname" runat="server" />
<asp:Button ID="btnconfig" runat="server" />
<asp:RequiredFieldValidator ID="obrprocname" runat="server" ControlToValidate="txtprocname" />
<asp:PlaceHolder ID="phParametros" runat="server" />
<asp:Literal ID="lbltestparam" runat="server" />
<asp:Repeater ID="lstParam" runat="server" />
<asp:PlaceHolder ID="phParamSaida" runat="server" />
<asp:Literal ID="lblParamSaida" runat="server" />
<asp:Label ID="lblCampos" runat="server" />
<asp:Button ID="btntest" runat="server" />
<asp:Button ID="btnok" runat="server" />
<asp:Button ID="btncancelsql" runat="server" />
<asp:Label ID="lblformat" runat="server" />
<asp:PlaceHolder ID="pnlXML" runat="server" />
<asp:Literal ID="lblSubTitleXML" runat="server" />
<asp:RadioButtonList ID="rdbXmlType" runat="server" />
<div id="pnlXmlFile" runat="server"></div>
<asp:Label ID="lblfilename" runat="server" />
<input type="file" id="impupload" runat="server" />
<div id="pnlXmlForm" runat="server"></div>
<asp:Label ID="lblXmlForm" runat="server" />
<asp:DropDownList ID="ddlXmlForm" runat="server" />
<asp:Button ID="btnokxml" runat="server" />
<asp:Button ID="btncancelxml" runat="server" />
<asp:PlaceHolder ID="pnlForm" runat="server" />
<asp:HiddenField ID="hidFormDataSourceName" runat="server" />
<asp:Literal ID="lblSubTitleForm" runat="server" />
<asp:Label ID="lblFormName" runat="server" />
<asp:DropDownList ID="ddlForms" runat="server" />
<div id="divFields" runat="server"></div>
<asp:Label ID="lblOrderByFieldForm" runat="server" />
<asp:DropDownList ID="ddlOrderByFieldForms" runat="server" />
<asp:RadioButtonList ID="rdbOrderByFieldsForms" runat="server" />
<asp:Label ID="lblFormFields" runat="server" />
<asp:Label ID="lblusedFields" runat="server" />
<wf:SelectList ID="dataFieldsForms" runat="server" />
<asp:Button ID="btnOKForm" runat="server" />
<asp:Button ID="btnCancelForm" runat="server" />
<asp:PlaceHolder ID="pnlRest" runat="server" />
<asp:HiddenField ID="hdApiResult" runat="server" />
<asp:Literal ID="lblSubTitleRest" runat="server" />
<asp:Literal ID="litMainInfo" runat="server" />
<asp:Literal ID="litName" runat="server" />
<asp:TextBox ID="txtName" runat="server" />
<asp:RadioButtonList ID="rblAuthType" runat="server" />
<asp:Panel ID="pnlAuth" runat="server" />
<asp:Label ID="lblAuthUser" runat="server" />
<asp:RequiredFieldValidator ID="rfvAuthUser" runat="server" ControlToValidate="txtAuthUser" />
<asp:TextBox ID="txtAuthUser" runat="server" />
<asp:Label ID="lblAuthPWD" runat="server" />
<asp:RequiredFieldValidator ID="rfvauthPWD" runat="server" ControlToValidate="txtAuthPWD" />
<asp:TextBox ID="txtAuthPWD" runat="server" />
</form>
</body>
</html>
