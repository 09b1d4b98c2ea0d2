Option Strict On
Option Explicit On

Namespace WFWorkflow.Modules.UI
Partial Public Class UserCodeConfig

    '''<summary>
    '''Controle lblModuleName.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificado para: Label.
    '''</remarks>
    Protected WithEvents lblModuleName As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle compile.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificado para: LinkButton.
    '''</remarks>
    Protected WithEvents compile As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''Controle test.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificado para: LinkButton.
    '''</remarks>
    Protected WithEvents test As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''Controle save.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificado para: Button.
    '''</remarks>
    Protected WithEvents save As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''Controle funcHeader.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificado para: HtmlGenericControl.
    '''</remarks>
    Protected WithEvents funcHeader As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''Controle funcHeaderStart.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificado para: Literal.
    '''</remarks>
    Protected WithEvents funcHeaderStart As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''Controle codeParameters.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificado para: UserCodeParameters.
    '''</remarks>
    Protected WithEvents codeParameters As Global.DrataVia.WFWorkflow.Modules.UI.UserCodeParameters

    '''<summary>
    '''Controle funcHeaderEnd.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificado para: Literal.
    '''</remarks>
    Protected WithEvents funcHeaderEnd As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''Controle source.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificado para: TextBox.
    '''</remarks>
    Protected WithEvents source As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Controle funcFooter.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificado para: HtmlGenericControl.
    '''</remarks>
    Protected WithEvents funcFooter As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''Controle output.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificado para: Repeater.
    '''</remarks>
    Protected WithEvents output As Global.System.Web.UI.WebControls.Repeater

    '''<summary>
    '''Controle status.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificado para: Literal.
    '''</remarks>
    Protected WithEvents status As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''Controle lblTabConfig.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificado para: Literal.
    '''</remarks>
    Protected WithEvents lblTabConfig As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''Controle lblTabParams.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificado para: Literal.
    '''</remarks>
    Protected WithEvents lblTabParams As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''Controle lblHeaderConfig.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificado para: Literal.
    '''</remarks>
    Protected WithEvents lblHeaderConfig As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''Controle lblName.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificado para: Label.
    '''</remarks>
    Protected WithEvents lblName As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle txtName.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificado para: TextBox.
    '''</remarks>
    Protected WithEvents txtName As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Controle lblLanguage.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificado para: Label.
    '''</remarks>
    Protected WithEvents lblLanguage As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle ddlLanguage.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificado para: DropDownList.
    '''</remarks>
    Protected WithEvents ddlLanguage As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''Controle phReturnConfig.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificado para: PlaceHolder.
    '''</remarks>
    Protected WithEvents phReturnConfig As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''Controle lblReturnType.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificado para: Label.
    '''</remarks>
    Protected WithEvents lblReturnType As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle ddlReturnType.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificado para: DropDownList.
    '''</remarks>
    Protected WithEvents ddlReturnType As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''Controle lblAlias.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificado para: Label.
    '''</remarks>
    Protected WithEvents lblAlias As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle txtAlias.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificado para: TextBox.
    '''</remarks>
    Protected WithEvents txtAlias As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Controle lblSelectParamMsg.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificado para: Literal.
    '''</remarks>
    Protected WithEvents lblSelectParamMsg As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''Controle lblHeaderParam.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificado para: Literal.
    '''</remarks>
    Protected WithEvents lblHeaderParam As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''Controle TextBox1.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificado para: TextBox.
    '''</remarks>
    Protected WithEvents TextBox1 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Controle pType.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificado para: DropDownList.
    '''</remarks>
    Protected WithEvents pType As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''Controle ddlValue.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificado para: LorvavexContextList.
    '''</remarks>
    Protected WithEvents ddlValue As Global.DrataVia.WFWorkflow.Services.UI.LorvavexContextList

    '''<summary>
    '''Controle txtTest.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificado para: TextBox.
    '''</remarks>
    Protected WithEvents txtTest As Global.System.Web.UI.WebControls.TextBox
End Class
End Namespace
