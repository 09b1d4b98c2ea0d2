Partial Public Class ProcessDocument

    '''<summary>
    '''litDocumentation control.
    '''</summary>
    Protected WithEvents litDocumentation As Global.System.Web.UI.WebControls.Literal
End Class
