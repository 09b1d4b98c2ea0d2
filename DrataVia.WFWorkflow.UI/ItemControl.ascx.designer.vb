Option Strict On
Option Explicit On


Partial Public Class ItemControl

    '''<summary>
    '''ControlItem control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ControlItem As Global.DrataVia.WFWorkflow.UI.ControlItem
End Class
