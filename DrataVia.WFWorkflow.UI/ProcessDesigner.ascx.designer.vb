Option Strict On
Option Explicit On


Partial Public Class ProcessDesigner

    '''<summary>
    '''litTranslation control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litTranslation As Global.System.Web.UI.WebControls.Literal
End Class
