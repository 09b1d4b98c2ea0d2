Option Strict On
Option Explicit On


Namespace WFWorkflow.Modules.UI
Partial Public Class FileManagement

    '''<summary>
    '''Controle lblModuleName.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo, movendo-a do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblModuleName As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle lblnome.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo, movendo-a do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblnome As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle txtnome.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo, movendo-a do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents txtnome As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Controle obrnome.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo, movendo-a do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents obrnome As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''Controle lblmsg.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo, movendo-a do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblmsg As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle HTMLContent.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo, movendo-a do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents HTMLContent As Global.DrataVia.WFWorkflow.Services.UI.LorvavexHTMLEditor

    '''<summary>
    '''Controle btnok.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo, movendo-a do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents btnok As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''Controle btncancel.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo, movendo-a do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents btncancel As Global.System.Web.UI.HtmlControls.HtmlInputButton
End Class
End Namespace
