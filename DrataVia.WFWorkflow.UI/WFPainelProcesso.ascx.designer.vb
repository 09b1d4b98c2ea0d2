Partial Public Class WFPainelProcesso

    '''<summary>
    '''pnlEtapas control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlEtapas As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''lblTitle control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblTitle As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''rptItemsProcess control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rptItemsProcess As Global.System.Web.UI.WebControls.Repeater

    '''<summary>
    '''pnlPagerEtapas control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlPagerEtapas As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''etapasPager control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents etapasPager As Global.DrataVia.ServerControls.WebPaging

    '''<summary>
    '''etapasTotalPages control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents etapasTotalPages As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''pnCharts control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnCharts As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''updValue control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents updValue As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''updateButton control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents updateButton As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''lblSla control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblSla As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''chtSLAProcessos control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chtSLAProcessos As Global.Telerik.Web.UI.RadHtmlChart

    '''<summary>
    '''chtSLAEtapas control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chtSLAEtapas As Global.Telerik.Web.UI.RadHtmlChart

    '''<summary>
    '''pnProdutividade control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnProdutividade As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''lblProductivity control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblProductivity As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''rptProdutividade control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rptProdutividade As Global.System.Web.UI.WebControls.Repeater

    '''<summary>
    '''pnlPagerProdutividade control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlPagerProdutividade As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''RightWebPager control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents RightWebPager As Global.DrataVia.ServerControls.WebPaging

    '''<summary>
    '''lblRightTotalPages control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblRightTotalPages As Global.System.Web.UI.WebControls.Label
End Class
