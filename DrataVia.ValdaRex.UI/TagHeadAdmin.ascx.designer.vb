Option Strict On
Option Explicit On


Partial Public Class TagHeadAdmin

    '''<summary>
    '''Tutorial control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Tutorial As Global.System.Web.UI.UserControl
End Class
