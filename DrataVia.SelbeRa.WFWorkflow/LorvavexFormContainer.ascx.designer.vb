Partial Public Class LorvavexFormContainer
    
    '''<summary>
    '''plhForms control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents plhForms As Global.System.Web.UI.WebControls.PlaceHolder
End Class
