Option Strict On
Option Explicit On


Namespace DrataVia.SelbeRa.UI
Partial Public Class RestApiParameters

    '''<summary>
    '''Control litParameters.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litParameters As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''Control litNewParam.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litNewParam As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''Control btnAdd.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnAdd As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''Control litName.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litName As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''Control litValue.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litValue As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''Control litTestValue.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litTestValue As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''Control rptItems.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rptItems As Global.System.Web.UI.WebControls.Repeater
End Class
End Namespace
