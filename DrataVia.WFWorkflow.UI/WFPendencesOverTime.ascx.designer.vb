Option Strict On
Option Explicit On


Partial Public Class PendenciesOverTime

    '''<summary>
    '''lnkOverdue control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkOverdue As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''lnkDueToday control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkDueToday As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''lnkDueWeek control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkDueWeek As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''lnkDueMonth control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkDueMonth As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''lnkMine control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkMine As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''lnkPendingOverWeek control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkPendingOverWeek As Global.System.Web.UI.WebControls.HyperLink
End Class
