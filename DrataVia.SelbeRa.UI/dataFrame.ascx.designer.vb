Option Strict On
Option Explicit On
Option Infer On

Namespace DrataVia.SelbeRa.UI
Partial Public Class DataFrame1

    '''<summary>
    '''Controle rptSources.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração de campo do arquivo de designer em um arquivo code-behind.
    '''</remarks>
    Protected WithEvents rptSources As Global.System.Web.UI.WebControls.Repeater
End Class
End Namespace
