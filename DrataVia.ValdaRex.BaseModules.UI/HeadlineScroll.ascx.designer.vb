Option Strict On
Option Explicit On


Partial Public Class HeadlineScroll

    '''<summary>
    '''headlines control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents headlines As Global.System.Web.UI.WebControls.Repeater
End Class
