Option Strict On
Option Explicit On


Partial Public Class PopupConfig

    '''<summary>EditorManager1 control.</summary>
    Protected WithEvents EditorManager1 As Global.DrataVia.ValdaRex.Controls.Content.EditorManager

    '''<summary>txturl control.</summary>
    Protected WithEvents txturl As Global.System.Web.UI.WebControls.TextBox

    '''<summary>lblwidth control.</summary>
    Protected WithEvents lblwidth As Global.System.Web.UI.WebControls.Label

    '''<summary>txtwidth control.</summary>
    Protected WithEvents txtwidth As Global.System.Web.UI.WebControls.TextBox

    '''<summary>reqwidth control.</summary>
    Protected WithEvents reqwidth As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>cmpwidth control.</summary>
    Protected WithEvents cmpwidth As Global.System.Web.UI.WebControls.CompareValidator

    '''<summary>lblheight control.</summary>
    Protected WithEvents lblheight As Global.System.Web.UI.WebControls.Label

    '''<summary>txtheight control.</summary>
    Protected WithEvents txtheight As Global.System.Web.UI.WebControls.TextBox

    '''<summary>reqheight control.</summary>
    Protected WithEvents reqheight As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>cmpheight control.</summary>
    Protected WithEvents cmpheight As Global.System.Web.UI.WebControls.CompareValidator

    '''<summary>lblstart control.</summary>
    Protected WithEvents lblstart As Global.System.Web.UI.WebControls.Label

    '''<summary>dpkstart control.</summary>
    Protected WithEvents dpkstart As Global.DrataVia.ServerControls.DatePicker

    '''<summary>txtstarttime control.</summary>
    Protected WithEvents txtstarttime As Global.System.Web.UI.WebControls.TextBox

    '''<summary>vlstarttime control.</summary>
    Protected WithEvents vlstarttime As Global.System.Web.UI.WebControls.RegularExpressionValidator

    '''<summary>lblend control.</summary>
    Protected WithEvents lblend As Global.System.Web.UI.WebControls.Label

    '''<summary>dpkend control.</summary>
    Protected WithEvents dpkend As Global.DrataVia.ServerControls.DatePicker

    '''<summary>txtendtime control.</summary>
    Protected WithEvents txtendtime As Global.System.Web.UI.WebControls.TextBox

    '''<summary>vlendtime control.</summary>
    Protected WithEvents vlendtime As Global.System.Web.UI.WebControls.RegularExpressionValidator

    '''<summary>btnok control.</summary>
    Protected WithEvents btnok As Global.System.Web.UI.WebControls.Button

    '''<summary>btncancel control.</summary>
    Protected WithEvents btncancel As Global.System.Web.UI.HtmlControls.HtmlInputButton
End Class
