Option Strict On
Option Explicit On


Namespace WFWorkflow.Modules.UI

    Partial Public Class RestApiConfig

        '''<summary>
        '''hdApiResult control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents hdApiResult As Global.System.Web.UI.WebControls.HiddenField

        '''<summary>
        '''lblModuleName control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents lblModuleName As Global.System.Web.UI.WebControls.Label

        '''<summary>
        '''litMainInfo control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents litMainInfo As Global.System.Web.UI.WebControls.Literal

        '''<summary>
        '''litName control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents litName As Global.System.Web.UI.WebControls.Literal

        '''<summary>
        '''txtName control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents txtName As Global.System.Web.UI.WebControls.TextBox

        '''<summary>
        '''litMethod control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents litMethod As Global.System.Web.UI.WebControls.Literal

        '''<summary>
        '''ddlMethod control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents ddlMethod As Global.System.Web.UI.WebControls.DropDownList

        '''<summary>
        '''txtMethod control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents txtMethod As Global.System.Web.UI.WebControls.TextBox

        '''<summary>
        '''MethodValidation control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents MethodValidation As Global.System.Web.UI.WebControls.CustomValidator

        '''<summary>
        '''txtUrl control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents txtUrl As Global.System.Web.UI.WebControls.TextBox

        '''<summary>
        '''lblAutenticacao control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents lblAutenticacao As Global.System.Web.UI.WebControls.Label

        '''<summary>
        '''rdlTipoAutenticacao control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents rdlTipoAutenticacao As Global.System.Web.UI.WebControls.RadioButtonList

        '''<summary>
        '''pnlAuthentication control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents pnlAuthentication As Global.System.Web.UI.WebControls.Panel

        '''<summary>
        '''lblAutenticacaoUsuario control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents lblAutenticacaoUsuario As Global.System.Web.UI.WebControls.Label

        '''<summary>
        '''rfvUsuario control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents rfvUsuario As Global.System.Web.UI.WebControls.RequiredFieldValidator

        '''<summary>
        '''txtUsuario control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents txtUsuario As Global.System.Web.UI.WebControls.TextBox

        '''<summary>
        '''lblAutenticacaoSenha control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents lblAutenticacaoSenha As Global.System.Web.UI.WebControls.Label

        '''<summary>
        '''rfvSenha control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents rfvSenha As Global.System.Web.UI.WebControls.RequiredFieldValidator

        '''<summary>
        '''txtSenha control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents txtSenha As Global.System.Web.UI.WebControls.TextBox

        '''<summary>
        '''pnlCertificate control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents pnlCertificate As Global.System.Web.UI.WebControls.Panel

        '''<summary>
        '''lblCertificate control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents lblCertificate As Global.System.Web.UI.WebControls.Label

        '''<summary>
        '''ddlCertificates control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents ddlCertificates As Global.System.Web.UI.WebControls.DropDownList

        '''<summary>
        '''rfvCertificate control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents rfvCertificate As Global.System.Web.UI.WebControls.RequiredFieldValidator

        '''<summary>
        '''litReqType control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents litReqType As Global.System.Web.UI.WebControls.Literal

        '''<summary>
        '''ddlRequestContentType control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents ddlRequestContentType As Global.System.Web.UI.WebControls.DropDownList

        '''<summary>
        '''txtRequestContentType control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents txtRequestContentType As Global.System.Web.UI.WebControls.TextBox

        '''<summary>
        '''ReqTypeValidation control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents ReqTypeValidation As Global.System.Web.UI.WebControls.CustomValidator

        '''<summary>
        '''restParameters control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents restParameters As Global.DrataVia.WFWorkflow.Modules.UI.RestApiParameters

        '''<summary>
        '''litContent control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents litContent As Global.System.Web.UI.WebControls.Literal

        '''<summary>
        '''txtContent control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents txtContent As Global.System.Web.UI.WebControls.TextBox

        '''<summary>
        '''restHeaders control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents restHeaders As Global.DrataVia.WFWorkflow.Modules.UI.RestApiHeaders

        '''<summary>
        '''litRetorno control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents litRetorno As Global.System.Web.UI.WebControls.Literal

        '''<summary>
        '''litReturnFmt control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents litReturnFmt As Global.System.Web.UI.WebControls.Literal

        '''<summary>
        '''ddlResultType control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents ddlResultType As Global.System.Web.UI.WebControls.DropDownList

        '''<summary>
        '''phResultConfig control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents phResultConfig As Global.System.Web.UI.WebControls.PlaceHolder

        '''<summary>
        '''chkResult control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents chkResult As Global.System.Web.UI.WebControls.CheckBox

        '''<summary>
        '''phMockDef control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents phMockDef As Global.System.Web.UI.WebControls.PlaceHolder

        '''<summary>
        '''lblResult control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents lblResult As Global.System.Web.UI.WebControls.Label

        '''<summary>
        '''txtResult control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents txtResult As Global.System.Web.UI.WebControls.TextBox

        '''<summary>
        '''reqResult control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents reqResult As Global.System.Web.UI.WebControls.RequiredFieldValidator

        '''<summary>
        '''btnTest control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents btnTest As Global.System.Web.UI.WebControls.Button

        '''<summary>
        '''phResult control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents phResult As Global.System.Web.UI.WebControls.PlaceHolder

        '''<summary>
        '''litResult control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents litResult As Global.System.Web.UI.WebControls.Literal

        '''<summary>
        '''chkaddXML control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents chkaddXML As Global.System.Web.UI.WebControls.CheckBox

        '''<summary>
        '''litAttAlias control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents litAttAlias As Global.System.Web.UI.WebControls.Literal

        '''<summary>
        '''txtAttachmentAlias control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents txtAttachmentAlias As Global.System.Web.UI.WebControls.TextBox

        '''<summary>
        '''vlAlias control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents vlAlias As Global.System.Web.UI.WebControls.RegularExpressionValidator

        '''<summary>
        '''btnDownload control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents btnDownload As Global.System.Web.UI.WebControls.Button

        '''<summary>
        '''serviceOutputs control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents serviceOutputs As Global.DrataVia.WFWorkflow.Modules.UI.OutputsByStatusCode

        '''<summary>
        '''btnOK control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents btnOK As Global.System.Web.UI.WebControls.Button

        '''<summary>
        '''btnCancel control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents btnCancel As Global.System.Web.UI.WebControls.Button
    End Class
End Namespace
