Option Strict On
Option Explicit On


Partial Public Class AlvitixData

    '''<summary>
    '''rptSources control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rptSources As Global.System.Web.UI.WebControls.Repeater
End Class
