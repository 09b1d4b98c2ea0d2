Option Strict On
Option Explicit On


Partial Public Class PollConfig

    '''<summary>EditorManager1 control.</summary>
    Protected WithEvents EditorManager1 As Global.DrataVia.ValdaRex.Controls.Content.EditorManager

    '''<summary>lblpoll control.</summary>
    Protected WithEvents lblpoll As Global.System.Web.UI.WebControls.Label

    '''<summary>ddlpoll control.</summary>
    Protected WithEvents ddlpoll As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>btnok control.</summary>
    Protected WithEvents btnok As Global.System.Web.UI.WebControls.Button

    '''<summary>btncancel control.</summary>
    Protected WithEvents btncancel As Global.System.Web.UI.HtmlControls.HtmlInputButton
End Class
