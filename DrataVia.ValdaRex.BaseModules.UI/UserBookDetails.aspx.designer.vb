Option Strict On
Option Explicit On


Partial Public Class UserBookDetails

    '''<summary>avatar control.</summary>
    Protected WithEvents avatar As Global.DrataVia.ValdaRex.Controls.UserAvatar

    '''<summary>rptFields control.</summary>
    Protected WithEvents rptFields As Global.System.Web.UI.WebControls.Repeater
End Class
