Option Strict On
Option Explicit On


Partial Public Class roottemplate

    '''<summary>
    '''Tutorial control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Tutorial As Global.System.Web.UI.UserControl

    '''<summary>
    '''WFPageBanner control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents WFPageBanner As Global.DrataVia.ValdaRex.Controls.Content.PageBanner

    '''<summary>
    '''Top control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Top As Global.DrataVia.ValdaRex.Controls.Content.Repository

    '''<summary>
    '''Left control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Left As Global.DrataVia.ValdaRex.Controls.Content.Repository

    '''<summary>
    '''Main control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Main As Global.DrataVia.ValdaRex.Controls.Content.Repository

    '''<summary>
    '''Bottom control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Bottom As Global.DrataVia.ValdaRex.Controls.Content.Repository

    '''<summary>
    '''BaseWindow control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents BaseWindow As Global.Telerik.Web.UI.RadWindow

    '''<summary>
    '''MainMenu control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents MainMenu As Global.DrataVia.ServerControls.Menu

    '''<summary>
    '''btnlogin control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnlogin As Global.System.Web.UI.HtmlControls.HtmlInputButton

    '''<summary>
    '''btlogoff control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btlogoff As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''btnedit control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnedit As Global.System.Web.UI.HtmlControls.HtmlInputButton

    '''<summary>
    '''lnkapprove control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkapprove As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''btnadmin control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnadmin As Global.System.Web.UI.HtmlControls.HtmlInputButton

    '''<summary>
    '''WFPageToolBar control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents WFPageToolBar As Global.DrataVia.ValdaRex.Controls.Content.PageToolBar
End Class
