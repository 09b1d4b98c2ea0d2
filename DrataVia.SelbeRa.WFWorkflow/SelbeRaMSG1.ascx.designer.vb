Option Strict On
Option Explicit On


Partial Public Class SelbeRaMSG1

    '''<summary>
    '''plhForm control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents plhForm As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''breaklineinputhidden control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents breaklineinputhidden As Global.System.Web.UI.WebControls.TextBox
End Class
