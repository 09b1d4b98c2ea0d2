Partial Public Class SelbeRaModule

    '''<summary>
    '''divTabs control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents divTabs As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''breaklineinputhidden control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents breaklineinputhidden As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''plhForm control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents plhForm As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''lblFormMessage control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblFormMessage As Global.System.Web.UI.WebControls.Label
End Class
