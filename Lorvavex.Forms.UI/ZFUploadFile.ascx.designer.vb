Option Strict On
Option Explicit On


Partial Public Class ZFUploadFile

    '''<summary>
    '''Control pnlcontrol.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlcontrol As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''Control hidfileName.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hidfileName As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Control pnlUpload.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlUpload As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''Control asyncUpload.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents asyncUpload As Global.Telerik.Web.UI.RadAsyncUpload

    '''<summary>
    '''Control pnlFile.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlFile As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''Control phlnk.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents phlnk As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''Control btnExcluir.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnExcluir As Global.System.Web.UI.WebControls.ImageButton
End Class
