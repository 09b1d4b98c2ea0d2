Option Strict On
Option Explicit On


Partial Public Class Pendencies

    '''<summary>
    '''lnkMine control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkMine As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''rptMine control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rptMine As Global.System.Web.UI.WebControls.Repeater

    '''<summary>
    '''linkMine2 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents linkMine2 As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''lnkGroup control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkGroup As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''rptGroup control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rptGroup As Global.System.Web.UI.WebControls.Repeater

    '''<summary>
    '''lnkGroup2 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkGroup2 As Global.System.Web.UI.WebControls.HyperLink
End Class
