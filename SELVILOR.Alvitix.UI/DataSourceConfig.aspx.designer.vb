Option Strict On
Option Explicit On


Partial Public Class DataSourceConfig

    Protected WithEvents lblTitle As Global.System.Web.UI.WebControls.Label

    Protected WithEvents txtTitle As Global.System.Web.UI.WebControls.TextBox

    Protected WithEvents lblType As Global.System.Web.UI.WebControls.Label

    Protected WithEvents ddlType As Global.System.Web.UI.WebControls.DropDownList

    Protected WithEvents mvType As Global.System.Web.UI.WebControls.MultiView

    Protected WithEvents vwProcedure As Global.System.Web.UI.WebControls.View

    Protected WithEvents ucProcedure As Global.SELVILOR.Alvitix.UI.DataSourceProcedure

    Protected WithEvents vwWebService As Global.System.Web.UI.WebControls.View

    Protected WithEvents ucWebService As Global.SELVILOR.Alvitix.UI.DataSourceWebService

    Protected WithEvents vwXML As Global.System.Web.UI.WebControls.View

    Protected WithEvents ucXML As Global.SELVILOR.Alvitix.UI.DataSourceXML

    Protected WithEvents rptParams As Global.System.Web.UI.WebControls.Repeater

    Protected WithEvents btnTest As Global.System.Web.UI.WebControls.Button

    Protected WithEvents lblMessage As Global.System.Web.UI.WebControls.Label

    Protected WithEvents rptReturn As Global.System.Web.UI.WebControls.Repeater

    Protected WithEvents btnok As Global.System.Web.UI.WebControls.Button
End Class
