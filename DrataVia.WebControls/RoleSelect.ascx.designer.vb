Option Strict On
Option Explicit On

Partial Public Class RoleSelect

    '''<summary>
    '''myRolePicker control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents myRolePicker As Global.DrataVia.ServerControls.RolePicker
End Class
