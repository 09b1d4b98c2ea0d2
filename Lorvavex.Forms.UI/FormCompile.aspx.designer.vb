'------------------------------------------------------------------------------
' Controls of FormCompile.aspx.
'------------------------------------------------------------------------------
Option Strict On
Option Explicit On

Partial Public Class FormCompile

    Protected WithEvents rptMessages As Global.System.Web.UI.WebControls.Repeater

    Protected WithEvents chkDropColumns As Global.System.Web.UI.WebControls.CheckBoxList

    Protected WithEvents btnPublish As Global.System.Web.UI.WebControls.Button

    Protected WithEvents btnClose As Global.System.Web.UI.WebControls.Button
End Class
