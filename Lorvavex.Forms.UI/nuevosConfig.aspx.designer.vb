Partial Public Class nuevosConfig

    '''<summary>
    '''WFPageBanner control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents WFPageBanner As Global.DrataVia.ValdaRex.Controls.Content.PageBanner

    '''<summary>
    '''imagelogo control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents imagelogo As Global.System.Web.UI.HtmlControls.HtmlImage

    '''<summary>
    '''imagelogo2 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents imagelogo2 As Global.System.Web.UI.HtmlControls.HtmlImage

    '''<summary>
    '''litTitle1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litTitle1 As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''litTitle2 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litTitle2 As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''LorvavexFormContainer control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents LorvavexFormContainer As Global.Lorvavex.Forms.Engine.ServerControls.FormLoader

    '''<summary>
    '''litCloseMessage control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litCloseMessage As Global.System.Web.UI.WebControls.Literal
End Class
