Option Strict On
Option Explicit On


Partial Public Class fieldsEditor

    '''<summary>
    '''grdFields control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents grdFields As Global.Telerik.Web.UI.RadGrid

    '''<summary>
    '''lnkRefreshGrid control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkRefreshGrid As Global.System.Web.UI.WebControls.LinkButton
End Class
