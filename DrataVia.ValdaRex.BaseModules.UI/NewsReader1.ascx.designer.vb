Option Strict On
Option Explicit On


Partial Public Class NewsReader1

    '''<summary>
    '''lbltags control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbltags As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''rpttags control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rpttags As Global.System.Web.UI.WebControls.Repeater

End Class
