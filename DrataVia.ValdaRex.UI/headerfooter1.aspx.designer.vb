Option Strict On
Option Explicit On


Partial Public Class HeaderFooter1

    '''<summary>
    '''Controle WFPageToolBar.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração da variável do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents WFPageToolBar As Global.DrataVia.ValdaRex.Controls.Content.PageToolBar

    '''<summary>
    '''Controle headerfooter.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração da variável do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents headerfooter As Global.DrataVia.ValdaRex.Controls.Content.Repository
End Class
