Option Strict On
Option Explicit On


Namespace DrataVia.SelbeRa.UI
Partial Public Class HTMLControl

    '''<summary>
    '''Controle divControl.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração de campo movendo a declaração do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents divControl As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''Controle lblTextBefore.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração de campo movendo a declaração do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblTextBefore As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle noscrollview.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração de campo movendo a declaração do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents noscrollview As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''Controle lblview.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração de campo movendo a declaração do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblview As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle HTMLContent.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração de campo movendo a declaração do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents HTMLContent As Global.Telerik.Web.UI.RadEditor

    '''<summary>
    '''Controle lblTextAfter.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração de campo movendo a declaração do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblTextAfter As Global.System.Web.UI.WebControls.Label
End Class
End Namespace
