Partial Public Class FormsEdit

    '''<summary>
    '''PlhForms control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents PlhForms As Global.System.Web.UI.WebControls.PlaceHolder
End Class
