Option Strict On
Option Explicit On

Namespace DrataVia.SelbeRa.UI
Partial Public Class ConfigDataSources
    Inherits Global.System.Web.UI.Page

    '''<summary>
    '''Controle pnlCertificate.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer a um arquivo code-behind.
    '''</remarks>
    Protected WithEvents pnlCertificate As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''Controle lblCertificate.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer a um arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblCertificate As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle ddlCertificates.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer a um arquivo code-behind.
    '''</remarks>
    Protected WithEvents ddlCertificates As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''Controle rfvCertificate.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer a um arquivo code-behind.
    '''</remarks>
    Protected WithEvents rfvCertificate As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''Controle litMethod.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer a um arquivo code-behind.
    '''</remarks>
    Protected WithEvents litMethod As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''Controle ddlMethod.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer a um arquivo code-behind.
    '''</remarks>
    Protected WithEvents ddlMethod As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''Controle txtMethod.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer a um arquivo code-behind.
    '''</remarks>
    Protected WithEvents txtMethod As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Controle MethodValidation.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer a um arquivo code-behind.
    '''</remarks>
    Protected WithEvents MethodValidation As Global.System.Web.UI.WebControls.CustomValidator

    '''<summary>
    '''Controle lblUrlRest.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer a um arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblUrlRest As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle txtUrlRest.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer a um arquivo code-behind.
    '''</remarks>
    Protected WithEvents txtUrlRest As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Controle litReqType.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer a um arquivo code-behind.
    '''</remarks>
    Protected WithEvents litReqType As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''Controle ddlRequestContentType.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer a um arquivo code-behind.
    '''</remarks>
    Protected WithEvents ddlRequestContentType As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''Controle txtRequestContentType.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer a um arquivo code-behind.
    '''</remarks>
    Protected WithEvents txtRequestContentType As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Controle ReqTypeValidation.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer a um arquivo code-behind.
    '''</remarks>
    Protected WithEvents ReqTypeValidation As Global.System.Web.UI.WebControls.CustomValidator

    '''<summary>
    '''Controle litParameters.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer a um arquivo code-behind.
    '''</remarks>
    Protected WithEvents litParameters As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''Controle btnAdd.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer a um arquivo code-behind.
    '''</remarks>
    Protected WithEvents btnAdd As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''Controle litParameter.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer a um arquivo code-behind.
    '''</remarks>
    Protected WithEvents litParameter As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''Controle litValue.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer a um arquivo code-behind.
    '''</remarks>
    Protected WithEvents litValue As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''Controle litContext.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer a um arquivo code-behind.
    '''</remarks>
    Protected WithEvents litContext As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''Controle litTestValue.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer a um arquivo code-behind.
    '''</remarks>
    Protected WithEvents litTestValue As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''Controle rptItems.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer a um arquivo code-behind.
    '''</remarks>
    Protected WithEvents rptItems As Global.System.Web.UI.WebControls.Repeater

    '''<summary>
    '''Controle litContent.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer a um arquivo code-behind.
    '''</remarks>
    Protected WithEvents litContent As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''Controle txtContent.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer a um arquivo code-behind.
    '''</remarks>
    Protected WithEvents txtContent As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Controle restHeaders.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer a um arquivo code-behind.
    '''</remarks>
    Protected WithEvents restHeaders As Global.DrataVia.SelbeRa.UI.RestApiHeaders

    '''<summary>
    '''Controle litRetorno.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer a um arquivo code-behind.
    '''</remarks>
    Protected WithEvents litRetorno As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''Controle litReturnFmt.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer a um arquivo code-behind.
    '''</remarks>
    Protected WithEvents litReturnFmt As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''Controle ddlResultType.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer a um arquivo code-behind.
    '''</remarks>
    Protected WithEvents ddlResultType As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''Controle phResult.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer a um arquivo code-behind.
    '''</remarks>
    Protected WithEvents phResult As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''Controle litResult.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer a um arquivo code-behind.
    '''</remarks>
    Protected WithEvents litResult As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''Controle serviceOutputs.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer a um arquivo code-behind.
    '''</remarks>
    Protected WithEvents serviceOutputs As Global.DrataVia.SelbeRa.UI.OutputsByStatusCode

    '''<summary>
    '''Controle lblMethodsRest.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer a um arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblMethodsRest As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle lstMethodsRest.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer a um arquivo code-behind.
    '''</remarks>
    Protected WithEvents lstMethodsRest As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''Controle rfvMethodsRest.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer a um arquivo code-behind.
    '''</remarks>
    Protected WithEvents rfvMethodsRest As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''Controle ParametrosSaidaRest.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer a um arquivo code-behind.
    '''</remarks>
    Protected WithEvents ParametrosSaidaRest As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''Controle lblParamSaidaRest.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer a um arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblParamSaidaRest As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''Controle lblCamposRest.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer a um arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblCamposRest As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle btnTestRest.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer a um arquivo code-behind.
    '''</remarks>
    Protected WithEvents btnTestRest As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''Controle btnOKRest.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer a um arquivo code-behind.
    '''</remarks>
    Protected WithEvents btnOKRest As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''Controle btnCancelRest.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer a um arquivo code-behind.
    '''</remarks>
    Protected WithEvents btnCancelRest As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''Controle lblFormatRest.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer a um arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblFormatRest As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle pnlWEB.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer a um arquivo code-behind.
    '''</remarks>
    Protected WithEvents pnlWEB As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''Controle lblSubTitleWEB.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer a um arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblSubTitleWEB As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''Controle lblAutenticacaoWS.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer a um arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblAutenticacaoWS As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle rdlTipoAutenticacao.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer a um arquivo code-behind.
    '''</remarks>
    Protected WithEvents rdlTipoAutenticacao As Global.System.Web.UI.WebControls.RadioButtonList

    '''<summary>
    '''Controle pnlAuthentication.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer a um arquivo code-behind.
    '''</remarks>
    Protected WithEvents pnlAuthentication As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''Controle lblAutenticacaoUsuario.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer a um arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblAutenticacaoUsuario As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle rfvUsuario.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer a um arquivo code-behind.
    '''</remarks>
    Protected WithEvents rfvUsuario As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''Controle txtUsuario.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer a um arquivo code-behind.
    '''</remarks>
    Protected WithEvents txtUsuario As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Controle lblAutenticacaoSenha.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer a um arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblAutenticacaoSenha As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle rfvSenha.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer a um arquivo code-behind.
    '''</remarks>
    Protected WithEvents rfvSenha As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''Controle txtSenha.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer a um arquivo code-behind.
    '''</remarks>
    Protected WithEvents txtSenha As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Controle chkUserAgent.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer a um arquivo code-behind.
    '''</remarks>
    Protected WithEvents chkUserAgent As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''Controle lblConfigurarUserAgent.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer a um arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblConfigurarUserAgent As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle pnlUserAgent.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer a um arquivo code-behind.
    '''</remarks>
    Protected WithEvents pnlUserAgent As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''Controle lblUserAgent.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer a um arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblUserAgent As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle txtUserAgent.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer a um arquivo code-behind.
    '''</remarks>
    Protected WithEvents txtUserAgent As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Controle lblUrlWeb.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer a um arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblUrlWeb As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle txtUrlWeb.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer a um arquivo code-behind.
    '''</remarks>
    Protected WithEvents txtUrlWeb As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Controle btnSearchWeb.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer a um arquivo code-behind.
    '''</remarks>
    Protected WithEvents btnSearchWeb As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''Controle lblMethodsWeb.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer a um arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblMethodsWeb As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle lstMethodsWeb.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer a um arquivo code-behind.
    '''</remarks>
    Protected WithEvents lstMethodsWeb As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''Controle rfvMethodsWeb.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer a um arquivo code-behind.
    '''</remarks>
    Protected WithEvents rfvMethodsWeb As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''Controle pnlToggleNivelXml.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer a um arquivo code-behind.
    '''</remarks>
    Protected WithEvents pnlToggleNivelXml As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''Controle chkNivelXml.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer a um arquivo code-behind.
    '''</remarks>
    Protected WithEvents chkNivelXml As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''Controle lblAlterarNivelXml.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer a um arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblAlterarNivelXml As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle pnlNivelXml.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer a um arquivo code-behind.
    '''</remarks>
    Protected WithEvents pnlNivelXml As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''Controle lblNivelXml.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer a um arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblNivelXml As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle txtNivelXml.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer a um arquivo code-behind.
    '''</remarks>
    Protected WithEvents txtNivelXml As Global.System.Web.UI.WebControls.TextBox
End Class
End Namespace
