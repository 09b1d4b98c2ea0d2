Option Strict On
Option Explicit On


Partial Public Class RESTServices

    '''<summary>
    '''Controle lblTitle.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo movendo da declaração de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblTitle As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''Controle lblDSName.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo movendo da declaração de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblDSName As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle txtDSName.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo movendo da declaração de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents txtDSName As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Controle vlAlias.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo movendo da declaração de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents vlAlias As Global.System.Web.UI.WebControls.RegularExpressionValidator

    '''<summary>
    '''Controle chkRunAfterSave.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo movendo da declaração de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents chkRunAfterSave As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''Controle litMain.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo movendo da declaração de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents litMain As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''Controle lblURL.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo movendo da declaração de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblURL As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle reqURL.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo movendo da declaração de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents reqURL As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''Controle txtURL.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo movendo da declaração de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents txtURL As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Controle rdlTipoAutenticacao.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo movendo da declaração de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents rdlTipoAutenticacao As Global.System.Web.UI.WebControls.RadioButtonList

    '''<summary>
    '''Controle pnlAuthentication.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo movendo da declaração de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents pnlAuthentication As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''Controle lblAutenticacaoUsuario.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo movendo da declaração de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblAutenticacaoUsuario As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle rfvUsuario.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo movendo da declaração de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents rfvUsuario As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''Controle txtSOAPUSR.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo movendo da declaração de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents txtSOAPUSR As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Controle lblAutenticacaoSenha.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo movendo da declaração de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblAutenticacaoSenha As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle rfvSenha.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo movendo da declaração de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents rfvSenha As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''Controle txtSOAPPWD.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo movendo da declaração de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents txtSOAPPWD As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Controle pnlCertificate.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo movendo da declaração de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents pnlCertificate As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''Controle lblCertificate.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo movendo da declaração de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblCertificate As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle ddlCertificates.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo movendo da declaração de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents ddlCertificates As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''Controle rfvCertificate.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo movendo da declaração de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents rfvCertificate As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''Controle lblMethod.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo movendo da declaração de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblMethod As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle ddlMethod.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo movendo da declaração de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents ddlMethod As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''Controle txtMethod.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo movendo da declaração de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents txtMethod As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Controle lblContentType.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo movendo da declaração de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblContentType As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle ddlContentType.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo movendo da declaração de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents ddlContentType As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''Controle txtContentType.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo movendo da declaração de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents txtContentType As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Controle phBody.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo movendo da declaração de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents phBody As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''Controle lblcontent.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo movendo da declaração de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblcontent As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle reqContent.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo movendo da declaração de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents reqContent As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''Controle txtContent.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo movendo da declaração de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents txtContent As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Controle litParams.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo movendo da declaração de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents litParams As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''Controle lblParams.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo movendo da declaração de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblParams As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle btnAddParam.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo movendo da declaração de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents btnAddParam As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''Controle grdParams.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo movendo da declaração de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents grdParams As Global.Telerik.Web.UI.RadGrid

    '''<summary>
    '''Controle litHeaders.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo movendo da declaração de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents litHeaders As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''Controle ddlHeaders.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo movendo da declaração de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents ddlHeaders As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''Controle btnAddHeader.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo movendo da declaração de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents btnAddHeader As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''Controle grdHeaders.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo movendo da declaração de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents grdHeaders As Global.Telerik.Web.UI.RadGrid

    '''<summary>
    '''Controle phResultConfig.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo movendo da declaração de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents phResultConfig As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''Controle litReturn.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo movendo da declaração de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents litReturn As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''Controle chkResult.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo movendo da declaração de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents chkResult As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''Controle phResult.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo movendo da declaração de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents phResult As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''Controle lblResult.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo movendo da declaração de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblResult As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle txtResult.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo movendo da declaração de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents txtResult As Global.System.Web.UI.WebControls.TextBox
End Class
