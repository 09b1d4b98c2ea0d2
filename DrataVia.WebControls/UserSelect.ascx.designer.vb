Option Strict On
Option Explicit On

Partial Public Class UserSelect

    '''<summary>
    '''myUserPicker control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents myUserPicker As Global.DrataVia.ServerControls.UserPicker
End Class
