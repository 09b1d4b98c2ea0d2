Option Strict On
Option Explicit On

Partial Public Class Download

    '''<summary>
    '''GridExcel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents GridExcel As Global.System.Web.UI.WebControls.DataGrid
End Class
