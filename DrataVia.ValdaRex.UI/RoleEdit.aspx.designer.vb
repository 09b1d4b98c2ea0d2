Option Strict On
Option Explicit On


Partial Public Class RoleEdit

    '''<summary>
    '''Controle lblportaltitle.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo para mover-se do arquivo de designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblportaltitle As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle lblportal.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo para mover-se do arquivo de designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblportal As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle lblname.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo para mover-se do arquivo de designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblname As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle txtname.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo para mover-se do arquivo de designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents txtname As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Controle reqname.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo para mover-se do arquivo de designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents reqname As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''Controle chkEnabled.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo para mover-se do arquivo de designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents chkEnabled As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''Controle lblusers.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo para mover-se do arquivo de designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblusers As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle users.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo para mover-se do arquivo de designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents users As Global.DrataVia.ServerControls.AccessList

    '''<summary>
    '''Controle btnok.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo para mover-se do arquivo de designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents btnok As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''Controle btncancel.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo para mover-se do arquivo de designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents btncancel As Global.System.Web.UI.HtmlControls.HtmlInputButton
End Class
