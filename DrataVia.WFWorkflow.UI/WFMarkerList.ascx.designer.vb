Partial Public Class WFMarkerList

    '''<summary>
    '''lblReportDate control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblReportDate As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''grdLista control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents grdLista As Global.DrataVia.ServerControls.LorvavexGrid

    '''<summary>
    '''myTooltipManager control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents myTooltipManager As Global.Telerik.Web.UI.RadToolTipManager
End Class
