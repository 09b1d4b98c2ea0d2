Option Strict On
Option Explicit On


Namespace WFWorkflow.Modules.UI
Partial Public Class policies

    '''<summary>
    '''policyAliasWrongFormat control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents policyAliasWrongFormat As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''finalsubmit control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents finalsubmit As Global.System.Web.UI.WebControls.Button
End Class
End Namespace
