Option Strict On
Option Explicit On


Namespace DrataVia.SelbeRa.UI
Partial Public Class FormsReturn

    '''<summary>
    '''Controle lblTitle.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração de campo movendo a declaração do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblTitle As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle lblText.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração de campo movendo a declaração do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblText As Global.System.Web.UI.WebControls.Label
End Class
End Namespace
