Option Strict On
Option Explicit On

Partial Public Class RoleGroupSelect

    '''<summary>
    '''myRoleGroupPicker control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents myRoleGroupPicker As Global.DrataVia.ServerControls.RoleGroupPicker
End Class
