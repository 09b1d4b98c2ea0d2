Option Strict On
Option Explicit On


Partial Public Class WindowConfig

    '''<summary>EditorManager1 control.</summary>
    Protected WithEvents EditorManager1 As Global.DrataVia.ValdaRex.Controls.Content.EditorManager

    '''<summary>txturl control.</summary>
    Protected WithEvents txturl As Global.System.Web.UI.WebControls.TextBox

    '''<summary>lbldescription control.</summary>
    Protected WithEvents lbldescription As Global.System.Web.UI.WebControls.Label

    '''<summary>txtdescription control.</summary>
    Protected WithEvents txtdescription As Global.System.Web.UI.WebControls.TextBox

    '''<summary>lblwidth control.</summary>
    Protected WithEvents lblwidth As Global.System.Web.UI.WebControls.Label

    '''<summary>txtwidth control.</summary>
    Protected WithEvents txtwidth As Global.System.Web.UI.WebControls.TextBox

    '''<summary>lblheight control.</summary>
    Protected WithEvents lblheight As Global.System.Web.UI.WebControls.Label

    '''<summary>txtheight control.</summary>
    Protected WithEvents txtheight As Global.System.Web.UI.WebControls.TextBox

    '''<summary>txtusername control.</summary>
    Protected WithEvents txtusername As Global.System.Web.UI.WebControls.TextBox

    '''<summary>txtuserlogin control.</summary>
    Protected WithEvents txtuserlogin As Global.System.Web.UI.WebControls.TextBox

    '''<summary>txtuseremail control.</summary>
    Protected WithEvents txtuseremail As Global.System.Web.UI.WebControls.TextBox

    '''<summary>btnok control.</summary>
    Protected WithEvents btnok As Global.System.Web.UI.WebControls.Button

    '''<summary>btncancel control.</summary>
    Protected WithEvents btncancel As Global.System.Web.UI.HtmlControls.HtmlInputButton
End Class
