Option Strict On
Option Explicit On


Partial Public Class XMLFiles

    '''<summary>
    '''Controle lbltitle.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mover a declaração do campo do arquivo de designer a um arquivo code-behind.
    '''</remarks>
    Protected WithEvents lbltitle As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''Controle rblFileType.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mover a declaração do campo do arquivo de designer a um arquivo code-behind.
    '''</remarks>
    Protected WithEvents rblFileType As Global.System.Web.UI.WebControls.RadioButtonList

    '''<summary>
    '''Controle lblDSName.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mover a declaração do campo do arquivo de designer a um arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblDSName As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle txtDSName.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mover a declaração do campo do arquivo de designer a um arquivo code-behind.
    '''</remarks>
    Protected WithEvents txtDSName As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Controle vlAlias.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mover a declaração do campo do arquivo de designer a um arquivo code-behind.
    '''</remarks>
    Protected WithEvents vlAlias As Global.System.Web.UI.WebControls.RegularExpressionValidator

    '''<summary>
    '''Controle pnlXmlFile.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mover a declaração do campo do arquivo de designer a um arquivo code-behind.
    '''</remarks>
    Protected WithEvents pnlXmlFile As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''Controle lblfilename.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mover a declaração do campo do arquivo de designer a um arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblfilename As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle lblXMLFileName.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mover a declaração do campo do arquivo de designer a um arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblXMLFileName As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle uplfile.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mover a declaração do campo do arquivo de designer a um arquivo code-behind.
    '''</remarks>
    Protected WithEvents uplfile As Global.System.Web.UI.WebControls.FileUpload

    '''<summary>
    '''Controle pnlXmlForm.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mover a declaração do campo do arquivo de designer a um arquivo code-behind.
    '''</remarks>
    Protected WithEvents pnlXmlForm As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''Controle lblXmlForm.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mover a declaração do campo do arquivo de designer a um arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblXmlForm As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle ddlXmlForm.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mover a declaração do campo do arquivo de designer a um arquivo code-behind.
    '''</remarks>
    Protected WithEvents ddlXmlForm As Global.System.Web.UI.WebControls.DropDownList
End Class
