Option Strict On
Option Explicit On


Partial Public Class DividerConfig

    '''<summary>EditorManager1 control.</summary>
    Protected WithEvents EditorManager1 As Global.DrataVia.ValdaRex.Controls.Content.EditorManager

    '''<summary>grdDividers control.</summary>
    Protected WithEvents grdDividers As Global.System.Web.UI.WebControls.GridView

    '''<summary>lblname control.</summary>
    Protected WithEvents lblname As Global.System.Web.UI.WebControls.Label

    '''<summary>txtname control.</summary>
    Protected WithEvents txtname As Global.System.Web.UI.WebControls.TextBox

    '''<summary>lblwidth control.</summary>
    Protected WithEvents lblwidth As Global.System.Web.UI.WebControls.Label

    '''<summary>txtwidth control.</summary>
    Protected WithEvents txtwidth As Global.System.Web.UI.WebControls.TextBox

    '''<summary>reqwidth control.</summary>
    Protected WithEvents reqwidth As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>lblorder control.</summary>
    Protected WithEvents lblorder As Global.System.Web.UI.WebControls.Label

    '''<summary>txtorder control.</summary>
    Protected WithEvents txtorder As Global.System.Web.UI.WebControls.TextBox

    '''<summary>cmporder control.</summary>
    Protected WithEvents cmporder As Global.System.Web.UI.WebControls.CompareValidator

    '''<summary>chkhascontent control.</summary>
    Protected WithEvents chkhascontent As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>btnsave control.</summary>
    Protected WithEvents btnsave As Global.System.Web.UI.WebControls.Button

    '''<summary>btnok control.</summary>
    Protected WithEvents btnok As Global.System.Web.UI.WebControls.Button

    '''<summary>btncancel control.</summary>
    Protected WithEvents btncancel As Global.System.Web.UI.HtmlControls.HtmlInputButton
End Class
