Option Strict On
Option Explicit On


Partial Public Class PageBanner

    '''<summary>
    '''Controle btnlogin.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração da variável do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents btnlogin As Global.System.Web.UI.HtmlControls.HtmlInputButton

    '''<summary>
    '''Controle btlogoff.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração da variável do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents btlogoff As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''Controle btnedit.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração da variável do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents btnedit As Global.System.Web.UI.HtmlControls.HtmlInputButton

    '''<summary>
    '''Controle lnkapprove.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração da variável do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents lnkapprove As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''Controle btnadmin.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração da variável do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents btnadmin As Global.System.Web.UI.HtmlControls.HtmlInputButton

    '''<summary>
    '''Controle WFPageToolBar.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração da variável do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents WFPageToolBar As Global.DrataVia.ValdaRex.Controls.Content.PageToolBar
End Class
