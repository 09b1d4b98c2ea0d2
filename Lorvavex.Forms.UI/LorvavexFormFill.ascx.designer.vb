Option Strict On
Option Explicit On

Partial Public Class LorvavexFormFill

    '''<summary>
    '''Controle tsTabs.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração de campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents tsTabs As Global.Telerik.Web.UI.RadTabStrip

    '''<summary>
    '''Controle tb01.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração de campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents tb01 As Global.Telerik.Web.UI.RadTab

    '''<summary>
    '''Controle tb02.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração de campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents tb02 As Global.Telerik.Web.UI.RadTab

    '''<summary>
    '''Controle mpPages.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração de campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents mpPages As Global.Telerik.Web.UI.RadMultiPage

    '''<summary>
    '''Controle pagForm.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração de campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents pagForm As Global.Telerik.Web.UI.RadPageView

    '''<summary>
    '''Controle LorvavexFormContainer.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração de campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents LorvavexFormContainer As Global.Lorvavex.Forms.Engine.ServerControls.FormLoader

    '''<summary>
    '''Controle pagMessage.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração de campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents pagMessage As Global.Telerik.Web.UI.RadPageView

    '''<summary>
    '''Controle phMessage.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração de campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents phMessage As Global.System.Web.UI.WebControls.PlaceHolder
End Class
