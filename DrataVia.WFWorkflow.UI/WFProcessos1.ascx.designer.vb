Option Strict On
Option Explicit On


Partial Public Class Processos1

    '''<summary>
    '''lorvavexProcessesSection control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lorvavexProcessesSection As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''repLinks control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents repLinks As Global.System.Web.UI.WebControls.Repeater

    '''<summary>
    '''LorvavexLoader control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents LorvavexLoader As Global.DrataVia.WFWorkflow.UI.LorvavexLoader
End Class
