Option Strict On
Option Explicit On


Partial Public Class ProcessListAccess

    Protected WithEvents TagHeadAdmin As Global.DrataVia.ValdaRex.UI.TagHeadAdmin

    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    Protected WithEvents listaacesso As Global.DrataVia.ServerControls.AccessList
End Class
