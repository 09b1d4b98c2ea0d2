Partial Public Class FileItem

    '''<summary>
    '''lnkFile control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkFile As Global.System.Web.UI.WebControls.HyperLink
End Class
