Option Strict On
Option Explicit On


Namespace DrataVia.SelbeRa.UI
Partial Public Class FormContainer

    '''<summary>
    '''plhForms control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents plhForms As Global.System.Web.UI.WebControls.PlaceHolder
End Class
End Namespace
