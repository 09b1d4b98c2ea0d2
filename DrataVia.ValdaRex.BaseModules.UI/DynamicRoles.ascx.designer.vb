Partial Public Class DynamicRoles

    '''<summary>
    '''lblselrole control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblselrole As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lstroles control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lstroles As Global.System.Web.UI.WebControls.DropDownList
End Class
