Option Strict On
Option Explicit On


Partial Public Class FilePicker

    '''<summary>
    '''lstfiles control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lstfiles As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''fileuploader control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents fileuploader As Global.System.Web.UI.WebControls.FileUpload
End Class
