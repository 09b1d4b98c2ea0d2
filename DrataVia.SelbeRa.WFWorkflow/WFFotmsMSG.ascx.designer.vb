Option Strict On
Option Explicit On


Partial Public Class SelbeRaMSG

    '''<summary>
    '''Controle lblformname.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração de campo do arquivo de design para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblformname As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle ddlForm.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração de campo do arquivo de design para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents ddlForm As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''Controle pnlDIV.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração de campo do arquivo de design para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents pnlDIV As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''Controle lblseldiv.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração de campo do arquivo de design para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblseldiv As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle cblDIV.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração de campo do arquivo de design para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents cblDIV As Global.System.Web.UI.WebControls.CheckBoxList
End Class
