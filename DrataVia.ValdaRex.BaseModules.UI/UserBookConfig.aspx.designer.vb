Option Strict On
Option Explicit On


Partial Public Class UserBookConfig

    '''<summary>EditorManager1 control.</summary>
    Protected WithEvents EditorManager1 As Global.DrataVia.ValdaRex.Controls.Content.EditorManager

    '''<summary>chkUseCustomItems control.</summary>
    Protected WithEvents chkUseCustomItems As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>chkListInactiveUsers control.</summary>
    Protected WithEvents chkListInactiveUsers As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>chkListSystemUsers control.</summary>
    Protected WithEvents chkListSystemUsers As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>chkHideSearch control.</summary>
    Protected WithEvents chkHideSearch As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>chkListOnLoad control.</summary>
    Protected WithEvents chkListOnLoad As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>chkOpenListInPopup control.</summary>
    Protected WithEvents chkOpenListInPopup As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>rptFields control.</summary>
    Protected WithEvents rptFields As Global.System.Web.UI.WebControls.Repeater

    '''<summary>phCustom control.</summary>
    Protected WithEvents phCustom As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>ueEditor control.</summary>
    Protected WithEvents ueEditor As Global.DrataVia.ValdaRex.BaseModules.UI.UserListEdit

    '''<summary>grdItems control.</summary>
    Protected WithEvents grdItems As Global.System.Web.UI.WebControls.GridView

    '''<summary>btnok control.</summary>
    Protected WithEvents btnok As Global.System.Web.UI.WebControls.Button

    '''<summary>btncancel control.</summary>
    Protected WithEvents btncancel As Global.System.Web.UI.HtmlControls.HtmlInputButton
End Class
