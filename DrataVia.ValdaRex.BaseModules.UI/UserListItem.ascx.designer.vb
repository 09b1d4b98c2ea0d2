Partial Public Class UserListItem

    '''<summary>
    '''row control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents row As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''avatar control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents avatar As Global.DrataVia.ValdaRex.Controls.UserAvatar

    '''<summary>
    '''phFields control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents phFields As Global.System.Web.UI.WebControls.PlaceHolder
End Class
