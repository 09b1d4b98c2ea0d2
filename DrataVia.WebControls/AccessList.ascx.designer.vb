Option Strict On
Option Explicit On

Partial Public Class AccessList

    '''<summary>
    '''myAccessList control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents myAccessList As Global.DrataVia.ServerControls.AccessList
End Class
