Option Strict On
Option Explicit On


Partial Public Class Link

    '''<summary>
    '''Controle lblstatus.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar move a declaração do campo do arquivo de designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblstatus As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle txtstatus.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar move a declaração do campo do arquivo de designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents txtstatus As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Controle btnok.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar move a declaração do campo do arquivo de designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents btnok As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''Controle btncancel.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar move a declaração do campo do arquivo de designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents btncancel As Global.System.Web.UI.HtmlControls.HtmlInputButton
End Class
