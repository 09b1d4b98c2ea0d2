Option Strict On
Option Explicit On

Namespace WFWorkflow.Modules.UI
Partial Public Class Deadline1

    '''<summary>
    '''Controle lblselect.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para Modificar, mova a declaração de campo do arquivo de designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblselect As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle lstdeadlines.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para Modificar, mova a declaração de campo do arquivo de designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents lstdeadlines As Global.System.Web.UI.WebControls.Repeater

    '''<summary>
    '''Controle btnok.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para Modificar, mova a declaração de campo do arquivo de designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents btnok As Global.System.Web.UI.WebControls.Button
End Class
End Namespace
