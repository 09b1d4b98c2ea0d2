Partial Public Class AdminPage

    '''<summary>
    '''lbluser control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbluser As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''litAtalhos control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litAtalhos As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''litCriarProcessos control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litCriarProcessos As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''litMsgProcessos control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litMsgProcessos As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''lblAcessarProcessos control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblAcessarProcessos As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''litCriarFormularios control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litCriarFormularios As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''litMsgForms control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litMsgForms As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''lblAcessarForms control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblAcessarForms As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''litCriarPaginas control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litCriarPaginas As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''litMsgPaginas control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litMsgPaginas As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''lblAcessarPaginas control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblAcessarPaginas As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''litCriarMenus control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litCriarMenus As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''litMsgMenus control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litMsgMenus As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''lblAcessarMenus control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblAcessarMenus As Global.System.Web.UI.WebControls.Label
End Class
