Option Strict On
Option Explicit On

Partial Public Class SendEmail

    '''<summary>
    '''hidAlias control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hidAlias As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''hidDIVs control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hidDIVs As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''lblMailDest control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblMailDest As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtMailDest control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtMailDest As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''lblMailTitle control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblMailTitle As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtMailTitle control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtMailTitle As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''lblMailText control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblMailText As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''mailText control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents mailText As Global.Telerik.Web.UI.RadEditor
End Class
