Option Strict On
Option Explicit On

Imports DrataVia.ServerControls
Imports DrataVia.WebControls
Partial Public Class ImagePicker

    '''<summary>
    '''lstImages control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lstImages As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''ImageUploader control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ImageUploader As Global.DrataVia.ServerControls.ImageUpload

    '''<summary>
    '''vlimage control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents vlimage As Global.System.Web.UI.WebControls.RegularExpressionValidator
End Class
