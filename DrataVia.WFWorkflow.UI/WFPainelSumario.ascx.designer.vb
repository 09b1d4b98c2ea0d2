Option Strict On
Option Explicit On


Partial Public Class WFPainelSumario

    '''<summary>
    '''pnProcessos control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnProcessos As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''lblProcessos control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblProcessos As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''rptProcessos control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rptProcessos As Global.System.Web.UI.WebControls.Repeater

    '''<summary>
    '''pnlPagerProcessos control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlPagerProcessos As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''LeftWebPager control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents LeftWebPager As Global.DrataVia.ServerControls.WebPaging

    '''<summary>
    '''lblLeftTotalPages control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblLeftTotalPages As Global.System.Web.UI.WebControls.Label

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
    '''lblSLA control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblSLA As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''chtProcessos control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chtProcessos As Global.Telerik.Web.UI.RadHtmlChart

    '''<summary>
    '''chtEtapas control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chtEtapas As Global.Telerik.Web.UI.RadHtmlChart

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
