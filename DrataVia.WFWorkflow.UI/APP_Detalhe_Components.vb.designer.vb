Partial Public Class GPS

    '''<summary>
    '''Controle GPSViewLabel.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents GPSViewLabel As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle ddlGPSs.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents ddlGPSs As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''Controle pnSVG.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents pnSVG As Global.System.Web.UI.WebControls.PlaceHolder
End Class

Partial Public Class Historico

    '''<summary>
    '''Controle phsubprocess.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents phsubprocess As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''Controle ddlSubprocess.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents ddlSubprocess As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''Controle pnlHistorico.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents pnlHistorico As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''Controle grdHistorico.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents grdHistorico As Global.Telerik.Web.UI.RadGrid

    '''<summary>
    '''Controle btnExport.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents btnExport As Global.System.Web.UI.WebControls.Button
End Class
