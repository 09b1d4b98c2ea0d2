Option Strict On
Option Explicit On


Namespace DrataVia.SelbeRa.UI
Partial Public Class FormsAccessList

    '''<summary>
    '''divControl control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents divControl As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''selItems control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents selItems As Global.DrataVia.ServerControls.SelectList

    '''<summary>
    '''txtview1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtview1 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblview1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblview1 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtview2 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtview2 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblview2 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblview2 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lbxAceitosHidden control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbxAceitosHidden As Global.System.Web.UI.WebControls.TextBox
End Class
End Namespace
