Option Strict On
Option Explicit On


Namespace WFWorkflow.Modules.UI
Partial Public Class Arquivo1
    
    '''<summary>
    '''lbltexto control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbltexto As Global.System.Web.UI.WebControls.Label
    
    '''<summary>
    '''fuarquivo control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents fuarquivo As Global.Telerik.Web.UI.RadAsyncUpload
    
    '''<summary>
    '''btnok control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnok As Global.System.Web.UI.WebControls.Button
End Class
End Namespace
