Option Strict On
Option Explicit On

Namespace DrataVia.SelbeRa.UI
Partial Public Class FormsChild

    '''<summary>
    '''divControl control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents divControl As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''btnInsert control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnInsert As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''pnInlineChildForm control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnInlineChildForm As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''txtValidatorField control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtValidatorField As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''ListChild control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ListChild As Global.System.Web.UI.WebControls.DataGrid
End Class
End Namespace
