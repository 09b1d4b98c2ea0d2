Option Strict On
Option Explicit On


Partial Public Class LorvavexFormConfig

    '''<summary>EditorManager1 control.</summary>
    Protected WithEvents EditorManager1 As Global.DrataVia.ValdaRex.Controls.Content.EditorManager

    '''<summary>lblFormSel control.</summary>
    Protected WithEvents lblFormSel As Global.System.Web.UI.WebControls.Label

    '''<summary>ddlForms control.</summary>
    Protected WithEvents ddlForms As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>phSelDIVs control.</summary>
    Protected WithEvents phSelDIVs As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>lblseldivs control.</summary>
    Protected WithEvents lblseldivs As Global.System.Web.UI.WebControls.Label

    '''<summary>chkDIVs control.</summary>
    Protected WithEvents chkDIVs As Global.System.Web.UI.WebControls.CheckBoxList

    '''<summary>grdActions control.</summary>
    Protected WithEvents grdActions As Global.System.Web.UI.WebControls.GridView

    '''<summary>ddlActions control.</summary>
    Protected WithEvents ddlActions As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>btnAddAction control.</summary>
    Protected WithEvents btnAddAction As Global.System.Web.UI.WebControls.Button

    '''<summary>pnlAction control.</summary>
    Protected WithEvents pnlAction As Global.System.Web.UI.WebControls.Panel

    '''<summary>phAction control.</summary>
    Protected WithEvents phAction As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>btnSaveAction control.</summary>
    Protected WithEvents btnSaveAction As Global.System.Web.UI.WebControls.Button

    '''<summary>btnCancelAction control.</summary>
    Protected WithEvents btnCancelAction As Global.System.Web.UI.WebControls.Button

    '''<summary>btnok control.</summary>
    Protected WithEvents btnok As Global.System.Web.UI.WebControls.Button

    '''<summary>btncancel control.</summary>
    Protected WithEvents btncancel As Global.System.Web.UI.HtmlControls.HtmlInputButton
End Class
