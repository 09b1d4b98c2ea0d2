Option Strict On
Option Explicit On


Partial Public Class AlvitixMobileEdit

    Protected WithEvents lnkSettings As Global.System.Web.UI.WebControls.LinkButton

    Protected WithEvents lnkFields As Global.System.Web.UI.WebControls.LinkButton

    Protected WithEvents lnkData As Global.System.Web.UI.WebControls.LinkButton

    Protected WithEvents mvEditor As Global.System.Web.UI.WebControls.MultiView

    Protected WithEvents vwSettings As Global.System.Web.UI.WebControls.View

    Protected WithEvents settings As Global.SELVILOR.Alvitix.UI.AlvitixSettings

    Protected WithEvents vwFields As Global.System.Web.UI.WebControls.View

    Protected WithEvents ddlControls As Global.System.Web.UI.WebControls.DropDownList

    Protected WithEvents btnAddControl As Global.System.Web.UI.WebControls.Button

    Protected WithEvents fields As Global.SELVILOR.Alvitix.UI.fieldsEditor

    Protected WithEvents hidFieldId As Global.System.Web.UI.WebControls.HiddenField

    Protected WithEvents vwData As Global.System.Web.UI.WebControls.View

    Protected WithEvents data As Global.SELVILOR.Alvitix.UI.AlvitixData

    Protected WithEvents EditWindow As Global.DrataVia.ServerControls.WindowManager

    Protected WithEvents EditDialog As Global.Telerik.Web.UI.RadWindow
End Class
