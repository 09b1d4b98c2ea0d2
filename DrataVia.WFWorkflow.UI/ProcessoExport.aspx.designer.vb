Partial Public Class ProcessoExport

    '''<summary>
    '''lblmessage control.
    '''</summary>
    Protected WithEvents lblmessage As Global.System.Web.UI.WebControls.Label
End Class
