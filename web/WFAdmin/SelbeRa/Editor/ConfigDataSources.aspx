<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.SelbeRa.UI.ConfigDataSources" %>
<%@ Register Src="~/WFAdmin/SelbeRa/Editor/Controls/RestApiHeaders.ascx" TagPrefix="uc" TagName="RestApiHeaders" %>
<%@ Register Src="~/WFAdmin/SelbeRa/Editor/Controls/OutputsByStatusCode.ascx" TagPrefix="uc" TagName="OutputsByStatusCode" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<!DOCTYPE html>
<html>
<head runat="server"><title></title></head>
<body>
<form id="form1" runat="server" enctype="multipart/form-data">
<asp:ScriptManager runat="server"><Scripts><asp:ScriptReference Path="/WFResources/Themes/js/wf-admin.js" /></Scripts></asp:ScriptManager>
<asp:PlaceHolder ID="pnlInsert" runat="server">
<asp:Button ID="btnInserirSQL" runat="server" CausesValidation="false" />
<asp:Button ID="btnInserirXML" runat="server" CausesValidation="false" />
<asp:Button ID="btnInsertForm" runat="server" CausesValidation="false" />
<asp:Button ID="btnInserirFormula" runat="server" CausesValidation="false" />
<asp:Button ID="btnInserirWEB" runat="server" CausesValidation="false" />
<asp:Button ID="btnInserirRest" runat="server" CausesValidation="false" />
</asp:PlaceHolder>

<asp:PlaceHolder ID="pnlSQL" runat="server" Visible="false">
<h3><asp:Literal ID="lblSubTitleSql" runat="server" /></h3>
<p><asp:Label ID="lblconnection" runat="server" AssociatedControlID="lstconnection" /> <asp:DropDownList ID="lstconnection" runat="server" /></p>
<p><asp:Label ID="lblprocname" runat="server" AssociatedControlID="txtprocname" /> <asp:TextBox ID="txtprocname" runat="server" />
<asp:Button ID="btnconfig" runat="server" />
<asp:RequiredFieldValidator ID="obrprocname" runat="server" ControlToValidate="txtprocname" /></p>
<asp:PlaceHolder ID="phParametros" runat="server" Visible="false">
<h4><asp:Literal ID="lbltestparam" runat="server" /></h4>
<asp:Repeater ID="lstParam" runat="server">
<HeaderTemplate><table><tr><th><asp:Label ID="lblParametros" runat="server" /></th><th><asp:Label ID="lblParDefValue" runat="server" /></th><th><asp:Label ID="lblContexto" runat="server" /></th><th><asp:Label ID="lblTeste" runat="server" /></th></tr></HeaderTemplate>
<ItemTemplate><tr><td><asp:Label ID="lblparname" runat="server" /><asp:Label ID="lblpardets" runat="server" Visible="false" /></td><td><asp:TextBox ID="txtparvalue" runat="server" /></td><td><asp:DropDownList ID="lstContext" runat="server" /></td><td><asp:TextBox ID="txtpartstvalue" runat="server" /></td></tr></ItemTemplate>
<FooterTemplate></table></FooterTemplate>
</asp:Repeater>
</asp:PlaceHolder>
<asp:PlaceHolder ID="phParamSaida" runat="server" Visible="false">
<h4><asp:Literal ID="lblParamSaida" runat="server" /></h4>
<asp:Label ID="lblCampos" runat="server" />
</asp:PlaceHolder>
<p><asp:Button ID="btntest" runat="server" Visible="false" /> <asp:Button ID="btnok" runat="server" Visible="false" /> <asp:Button ID="btncancelsql" runat="server" CausesValidation="false" /></p>
<asp:Label ID="lblformat" runat="server" Visible="false" />
</asp:PlaceHolder>

<asp:PlaceHolder ID="pnlXML" runat="server" Visible="false">
<h3><asp:Literal ID="lblSubTitleXML" runat="server" /></h3>
<asp:RadioButtonList ID="rdbXmlType" runat="server" AutoPostBack="true" OnSelectedIndexChanged="rdbXmlType_SelectedIndexChanged"><asp:ListItem Value="file" Text="File" /><asp:ListItem Value="form" Text="Form" /></asp:RadioButtonList>
<div id="pnlXmlFile" runat="server" visible="false"><asp:Label ID="lblfilename" runat="server" /> <input type="file" id="impupload" runat="server" /></div>
<div id="pnlXmlForm" runat="server" visible="false"><asp:Label ID="lblXmlForm" runat="server" /> <asp:DropDownList ID="ddlXmlForm" runat="server" /></div>
<p><asp:Button ID="btnokxml" runat="server" /> <asp:Button ID="btncancelxml" runat="server" /></p>
</asp:PlaceHolder>

<asp:PlaceHolder ID="pnlForm" runat="server" Visible="false">
<asp:HiddenField ID="hidFormDataSourceName" runat="server" />
<h3><asp:Literal ID="lblSubTitleForm" runat="server" /></h3>
<p><asp:Label ID="lblFormName" runat="server" /> <asp:DropDownList ID="ddlForms" runat="server" AutoPostBack="true" OnSelectedIndexChanged="ddlForms_SelectedIndexChanged" /></p>
<div id="divFields" runat="server">
<p><asp:Label ID="lblOrderByFieldForm" runat="server" /> <asp:DropDownList ID="ddlOrderByFieldForms" runat="server" />
<asp:RadioButtonList ID="rdbOrderByFieldsForms" runat="server" RepeatDirection="Horizontal"><asp:ListItem Value="1" Text="Ascending" /><asp:ListItem Value="2" Text="Descending" /></asp:RadioButtonList></p>
<p><asp:Label ID="lblFormFields" runat="server" /> / <asp:Label ID="lblusedFields" runat="server" /></p>
<wf:SelectList ID="dataFieldsForms" runat="server" />
</div>
<p><asp:Button ID="btnOKForm" runat="server" OnClick="btnOKForm_Click" /> <asp:Button ID="btnCancelForm" runat="server" CausesValidation="false" OnClick="btnCancelForm_Click" /></p>
</asp:PlaceHolder>

<asp:Panel ID="pnlFormula" runat="server" Visible="false">
<h3><asp:Literal ID="lblSubTitleFORMULA" runat="server" /></h3>
<p><asp:Label ID="lblFormulaMetodos" runat="server" /> <asp:DropDownList ID="ddlFormulaMetodos" runat="server" AutoPostBack="true" /></p>
<p><asp:Label ID="lblFormulaParams" runat="server" /></p>
<asp:Repeater ID="rptFormulaParams" runat="server">
<HeaderTemplate><table><tr><th><asp:Label ID="lblParametros" runat="server" /></th><th><asp:Label ID="lblTipoParam" runat="server" /></th><th><asp:Label ID="lblParDefValue" runat="server" /></th><th><asp:Label ID="lblContexto" runat="server" /></th><th><asp:Label ID="lblTeste" runat="server" /></th></tr></HeaderTemplate>
<ItemTemplate><tr><td><asp:Label ID="lblParam" runat="server" /></td><td><asp:Label ID="lblParamType" runat="server" /></td><td><asp:TextBox ID="txtValue" runat="server" /></td><td><asp:DropDownList ID="ddlValue" runat="server" /></td><td><asp:TextBox ID="txtValueTest" runat="server" /></td></tr></ItemTemplate>
<FooterTemplate></table></FooterTemplate>
</asp:Repeater>
<table>
<tr id="ParametrosSaidaFormula1" runat="server" visible="false"><td><asp:Literal ID="lblParamSaidaFormula" runat="server" /></td></tr>
<tr id="ParametrosSaidaFormula2" runat="server"><td><asp:Label ID="lblCamposFormula" runat="server" /></td></tr>
</table>
<p><asp:Button ID="btnFormulaTest" runat="server" /> <asp:Button ID="btnFormulaOK" runat="server" Visible="false" /> <asp:Button ID="btnFormulaCancel" runat="server" CausesValidation="false" /></p>
<asp:Label ID="lblFormatFormula" runat="server" Visible="false" />
</asp:Panel>

<asp:PlaceHolder ID="pnlWEB" runat="server" Visible="false">
<h3><asp:Literal ID="lblSubTitleWEB" runat="server" /></h3>
<p><asp:Label ID="lblAutenticacaoWS" runat="server" />
<asp:RadioButtonList ID="rdlTipoAutenticacao" runat="server" AutoPostBack="true"><asp:ListItem Value="0" Selected="true" /><asp:ListItem Value="1" /><asp:ListItem Value="2" /><asp:ListItem Value="3" /></asp:RadioButtonList></p>
<asp:Panel ID="pnlAuthentication" runat="server">
<p><asp:Label ID="lblAutenticacaoUsuario" runat="server" /> <asp:TextBox ID="txtUsuario" runat="server" /><asp:RequiredFieldValidator ID="rfvUsuario" runat="server" ControlToValidate="txtUsuario" Text="*" /></p>
<p><asp:Label ID="lblAutenticacaoSenha" runat="server" /> <asp:TextBox ID="txtSenha" runat="server" TextMode="Password" /><asp:RequiredFieldValidator ID="rfvSenha" runat="server" ControlToValidate="txtSenha" Text="*" /></p>
</asp:Panel>
<p><asp:CheckBox ID="chkUserAgent" runat="server" AutoPostBack="true" OnCheckedChanged="chkUserAgent_CheckedChanged" /> <asp:Label ID="lblConfigurarUserAgent" runat="server" /></p>
<asp:Panel ID="pnlUserAgent" runat="server" Visible="false"><asp:Label ID="lblUserAgent" runat="server" /> <asp:TextBox ID="txtUserAgent" runat="server" /></asp:Panel>
<p><asp:Label ID="lblUrlWeb" runat="server" /> <asp:TextBox ID="txtUrlWeb" runat="server" /> <asp:Button ID="btnSearchWeb" runat="server" CausesValidation="false" /></p>
<p><asp:Label ID="lblMethodsWeb" runat="server" /> <asp:DropDownList ID="lstMethodsWeb" runat="server" AutoPostBack="true" /><asp:RequiredFieldValidator ID="rfvMethodsWeb" runat="server" ControlToValidate="lstMethodsWeb" Text="*" /></p>
<asp:Panel ID="pnlToggleNivelXml" runat="server" Visible="false"><asp:CheckBox ID="chkNivelXml" runat="server" AutoPostBack="true" OnCheckedChanged="chkNivelXml_CheckedChanged" /> <asp:Label ID="lblAlterarNivelXml" runat="server" /></asp:Panel>
<asp:Panel ID="pnlNivelXml" runat="server" Visible="false"><asp:Label ID="lblNivelXml" runat="server" /> <asp:TextBox ID="txtNivelXml" runat="server" Text="0" /></asp:Panel>
<asp:PlaceHolder ID="parametrosWeb1" runat="server" Visible="false">
<h4><asp:Literal ID="lblTestParamsWeb" runat="server" /></h4>
<asp:Repeater ID="lstParamWeb" runat="server">
<HeaderTemplate><table><tr><th><asp:Label ID="lblParametros" runat="server" /></th><th><asp:Label ID="lblParDefValue" runat="server" /></th><th><asp:Label ID="lblContexto" runat="server" /></th><th><asp:Label ID="lblTeste" runat="server" /></th></tr></HeaderTemplate>
<ItemTemplate><tr><td><asp:TextBox ID="txtParName" runat="server" ReadOnly="true" /><asp:Label ID="lblpardets" runat="server" Visible="false" /></td><td><asp:TextBox ID="txtparvalue" runat="server" /></td><td><asp:DropDownList ID="lstContext" runat="server" /></td><td><asp:TextBox ID="txtpartstvalue" runat="server" /></td></tr></ItemTemplate>
<FooterTemplate></table></FooterTemplate>
</asp:Repeater>
</asp:PlaceHolder>
<asp:PlaceHolder ID="ParametrosSaidaWeb" runat="server" Visible="false">
<h4><asp:Literal ID="lblParamSaidaWeb" runat="server" /></h4>
<table><asp:Label ID="lblCamposWeb" runat="server" /></table>
</asp:PlaceHolder>
<p><asp:Button ID="btnTestWeb" runat="server" Visible="false" /> <asp:Button ID="btnOkWeb" runat="server" Visible="false" /> <asp:Button ID="btnCancelWeb" runat="server" CausesValidation="false" /></p>
<asp:Label ID="lblFormatWeb" runat="server" Visible="false" />
</asp:PlaceHolder>

<asp:PlaceHolder ID="pnlRest" runat="server" Visible="false">
<asp:HiddenField ID="hdApiResult" runat="server" />
<h3><asp:Literal ID="lblSubTitleRest" runat="server" /></h3>
<p><asp:Literal ID="litMainInfo" runat="server" /></p>
<p><asp:Literal ID="litName" runat="server" /> <asp:TextBox ID="txtName" runat="server" /></p>
<asp:RadioButtonList ID="rblAuthType" runat="server" AutoPostBack="true"><asp:ListItem Value="0" Selected="true" /><asp:ListItem Value="1" /><asp:ListItem Value="2" /></asp:RadioButtonList>
<asp:Panel ID="pnlAuth" runat="server" Visible="false">
<p><asp:Label ID="lblAuthUser" runat="server" /> <asp:TextBox ID="txtAuthUser" runat="server" /><asp:RequiredFieldValidator ID="rfvAuthUser" runat="server" ControlToValidate="txtAuthUser" Text="*" /></p>
<p><asp:Label ID="lblAuthPWD" runat="server" /> <asp:TextBox ID="txtAuthPWD" runat="server" /><asp:RequiredFieldValidator ID="rfvauthPWD" runat="server" ControlToValidate="txtAuthPWD" Text="*" /></p>
</asp:Panel>
<asp:Panel ID="pnlCertificate" runat="server" Visible="false"><asp:Label ID="lblCertificate" runat="server" /> <asp:DropDownList ID="ddlCertificates" runat="server" /><asp:RequiredFieldValidator ID="rfvCertificate" runat="server" ControlToValidate="ddlCertificates" Text="*" /></asp:Panel>
<p><asp:Literal ID="litMethod" runat="server" /> <asp:DropDownList ID="ddlMethod" runat="server" /> <asp:TextBox ID="txtMethod" runat="server" /><asp:CustomValidator ID="MethodValidation" runat="server" Text="*" OnServerValidate="MethodValidation_ServerValidate" /></p>
<p><asp:Label ID="lblUrlRest" runat="server" /> <asp:TextBox ID="txtUrlRest" runat="server" /></p>
<p><asp:Literal ID="litReqType" runat="server" /> <asp:DropDownList ID="ddlRequestContentType" runat="server" /> <asp:TextBox ID="txtRequestContentType" runat="server" /><asp:CustomValidator ID="ReqTypeValidation" runat="server" Text="*" OnServerValidate="ReqTypeValidation_ServerValidate" /></p>
<h4><asp:Literal ID="litParameters" runat="server" /> <asp:Button ID="btnAdd" runat="server" CausesValidation="false" OnClick="Add_Click" /></h4>
<table><tr><th><asp:Literal ID="litParameter" runat="server" /></th><th><asp:Literal ID="litValue" runat="server" /></th><th><asp:Literal ID="litContext" runat="server" /></th><th><asp:Literal ID="litTestValue" runat="server" /></th><th></th></tr>
<asp:Repeater ID="rptItems" runat="server">
<ItemTemplate><tr><td><asp:TextBox ID="txtKey" runat="server" Text='<%# Eval("Key") %>' /></td><td><asp:TextBox ID="txtValue" runat="server" Text='<%# Eval("Value") %>' /></td><td><asp:DropDownList ID="lstContext" runat="server" /></td><td><asp:TextBox ID="txtTest" runat="server" Text='<%# Eval("TestValue") %>' /></td><td><asp:Button ID="btnRemove" runat="server" Text="x" CommandName="remove" CausesValidation="false" /></td></tr></ItemTemplate>
</asp:Repeater>
</table>
<p><asp:Literal ID="litContent" runat="server" /> <asp:TextBox ID="txtContent" runat="server" TextMode="MultiLine" /></p>
<uc:RestApiHeaders ID="restHeaders" runat="server" />
<h4><asp:Literal ID="litRetorno" runat="server" /></h4>
<p><asp:Literal ID="litReturnFmt" runat="server" /> <asp:DropDownList ID="ddlResultType" runat="server" /></p>
<asp:PlaceHolder ID="phResult" runat="server"><h4><asp:Literal ID="litResult" runat="server" /></h4><uc:OutputsByStatusCode ID="serviceOutputs" runat="server" /></asp:PlaceHolder>
<asp:PlaceHolder runat="server" Visible="false"><asp:Label ID="lblMethodsRest" runat="server" /> <asp:DropDownList ID="lstMethodsRest" runat="server" /><asp:RequiredFieldValidator ID="rfvMethodsRest" runat="server" ControlToValidate="lstMethodsRest" /></asp:PlaceHolder>
<asp:PlaceHolder ID="ParametrosSaidaRest" runat="server" Visible="false">
<h4><asp:Literal ID="lblParamSaidaRest" runat="server" /></h4>
<table><asp:Label ID="lblCamposRest" runat="server" /></table>
</asp:PlaceHolder>
<asp:ValidationSummary runat="server" />
<p><asp:Button ID="btnTestRest" runat="server" OnClick="Test_Click" /> <asp:Button ID="btnOKRest" runat="server" Visible="false" OnClick="Ok_Click" /> <asp:Button ID="btnCancelRest" runat="server" CausesValidation="false" /></p>
<asp:Label ID="lblFormatRest" runat="server" Visible="false" />
</asp:PlaceHolder>
</form>
</body>
</html>
