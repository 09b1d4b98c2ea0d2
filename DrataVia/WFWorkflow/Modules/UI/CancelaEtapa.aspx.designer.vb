Option Strict On
Option Explicit On


Namespace WFWorkflow.Modules.UI
Partial Public Class CancelaEtapa

    '''<summary>
    '''Controle lblModuleName.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo movendo a declaração do designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblModuleName As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle lblnome.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo movendo a declaração do designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblnome As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle txtnome.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo movendo a declaração do designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents txtnome As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Controle obrnome.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo movendo a declaração do designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents obrnome As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''Controle rblSelSteps.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo movendo a declaração do designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents rblSelSteps As Global.System.Web.UI.WebControls.RadioButtonList

    '''<summary>
    '''Controle phSteps.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo movendo a declaração do designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents phSteps As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''Controle lblEtapa.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo movendo a declaração do designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblEtapa As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle ddlEtapa.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo movendo a declaração do designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents ddlEtapa As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''Controle btnAddStep.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo movendo a declaração do designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents btnAddStep As Global.System.Web.UI.WebControls.ImageButton

    '''<summary>
    '''Controle rptSteps.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo movendo a declaração do designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents rptSteps As Global.System.Web.UI.WebControls.Repeater

    '''<summary>
    '''Controle btnok.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo movendo a declaração do designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents btnok As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''Controle btncancel.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo movendo a declaração do designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents btncancel As Global.System.Web.UI.HtmlControls.HtmlInputButton
End Class
End Namespace
