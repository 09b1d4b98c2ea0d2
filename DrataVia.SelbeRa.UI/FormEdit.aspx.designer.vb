Option Strict On
Option Explicit On


Namespace DrataVia.SelbeRa.UI
Partial Public Class FormEdit

    '''<summary>
    '''TagHeadAdmin control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents TagHeadAdmin As Global.DrataVia.ValdaRex.UI.TagHeadAdmin

    '''<summary>
    '''ltTitle control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ltTitle As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''FormSettings control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents FormSettings As Global.DrataVia.SelbeRa.UI.FormSettings
End Class
End Namespace
