Option Strict On
Option Explicit On


Namespace WFWorkflow.Modules.UI
Partial Public Class DownloadFile1

    Protected WithEvents btncontinue As Global.System.Web.UI.WebControls.LinkButton

End Class
End Namespace
