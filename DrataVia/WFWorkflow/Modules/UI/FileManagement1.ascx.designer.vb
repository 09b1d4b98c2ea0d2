Namespace WFWorkflow.Modules.UI
Partial Public Class FileManagement1
    
    '''<summary>
    '''phmessage control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents phmessage As Global.System.Web.UI.WebControls.PlaceHolder
    
    '''<summary>
    '''grdAnexos control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents grdAnexos As Global.System.Web.UI.WebControls.DataGrid
    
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
