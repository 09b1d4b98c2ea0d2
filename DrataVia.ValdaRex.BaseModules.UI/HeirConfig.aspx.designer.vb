Option Strict On
Option Explicit On


Partial Public Class HeirConfig

    '''<summary>EditorManager1 control.</summary>
    Protected WithEvents EditorManager1 As Global.DrataVia.ValdaRex.Controls.Content.EditorManager

    '''<summary>pkpage control.</summary>
    Protected WithEvents pkpage As Global.DrataVia.ValdaRex.UI.WFPagePicker

    '''<summary>btnlist control.</summary>
    Protected WithEvents btnlist As Global.System.Web.UI.WebControls.Button

    '''<summary>lblcontent control.</summary>
    Protected WithEvents lblcontent As Global.System.Web.UI.WebControls.Label

    '''<summary>ddlcontent control.</summary>
    Protected WithEvents ddlcontent As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>btnok control.</summary>
    Protected WithEvents btnok As Global.System.Web.UI.WebControls.Button

    '''<summary>btncancel control.</summary>
    Protected WithEvents btncancel As Global.System.Web.UI.HtmlControls.HtmlInputButton
End Class
