Partial Public Class WFPainel

    '''<summary>
    '''pnlAdvanced control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlAdvanced As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''lnkAdvanced control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkAdvanced As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''ItemControl control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ItemControl As Global.DrataVia.WFWorkflow.UI.ControlItem

    '''<summary>
    '''updControlPanel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents updControlPanel As Global.System.Web.UI.UpdatePanel

    '''<summary>
    '''WFPainelTiles control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents WFPainelTiles As Global.DrataVia.WFWorkflow.UI.WFPainelTiles

    '''<summary>
    '''WFPainelCharts control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents WFPainelCharts As Global.DrataVia.WFWorkflow.UI.WFPainelCharts

    '''<summary>
    '''UpdateInterval control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents UpdateInterval As Global.System.Web.UI.Timer

    '''<summary>
    '''LorvavexLoader control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents LorvavexLoader As Global.DrataVia.WFWorkflow.UI.LorvavexLoader
End Class
