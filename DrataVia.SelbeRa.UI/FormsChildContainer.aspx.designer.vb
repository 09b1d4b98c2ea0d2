Option Strict On
Option Explicit On

Namespace DrataVia.SelbeRa.UI
Partial Public Class FormsChildContainer
    
    '''<summary>
    '''Controle pchForm.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração de campo do arquivo de designer a um arquivo code-behind.
    '''</remarks>
    Protected WithEvents pchForm As Global.System.Web.UI.WebControls.PlaceHolder
    
    '''<summary>
    '''Controle lblPostBack.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração de campo do arquivo de designer a um arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblPostBack As Global.System.Web.UI.WebControls.PlaceHolder
End Class
End Namespace
