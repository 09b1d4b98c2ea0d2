Partial Public Class Formulas

    '''<summary>
    '''lblTitle control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblTitle As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''lblDSName control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblDSName As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtDSName control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtDSName As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''vlAlias control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents vlAlias As Global.System.Web.UI.WebControls.RegularExpressionValidator

    '''<summary>
    '''ddlMethods control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ddlMethods As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''phSingleField control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents phSingleField As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''hidParamName control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hidParamName As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''fpkFields control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents fpkFields As Global.Lorvavex.Forms.Engine.ServerControls.FormsFieldsPicker

    '''<summary>
    '''phParams control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents phParams As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''lblParams control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblParams As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''grdParams control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents grdParams As Global.Telerik.Web.UI.RadGrid
End Class
