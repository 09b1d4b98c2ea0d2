Option Strict On
Option Explicit On

Partial Public Class DataSourceProcedure

    '''<summary>
    '''lblConnString control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblConnString As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''ddlConnString control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ddlConnString As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''lblProcName control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblProcName As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtProcName control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtProcName As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''btnLoadProcedure control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnLoadProcedure As Global.System.Web.UI.WebControls.Button
End Class
