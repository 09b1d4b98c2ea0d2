Option Strict On
Option Explicit On


Namespace DrataVia.SelbeRa.UI
    Partial Public Class OutputsByStatusCode

        '''<summary>
        '''litOutputConfig control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents litOutputConfig As Global.System.Web.UI.WebControls.Literal

        '''<summary>
        '''litExplanation control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents litExplanation As Global.System.Web.UI.WebControls.Literal

        '''<summary>
        '''hdEditKey control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents hdEditKey As Global.System.Web.UI.WebControls.HiddenField

        '''<summary>
        '''lblType control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents lblType As Global.System.Web.UI.WebControls.Label

        '''<summary>
        '''ddlOutputType control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents ddlOutputType As Global.System.Web.UI.WebControls.DropDownList

        '''<summary>
        '''lblStart control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents lblStart As Global.System.Web.UI.WebControls.Label

        '''<summary>
        '''txtRangeStart control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents txtRangeStart As Global.System.Web.UI.WebControls.TextBox

        '''<summary>
        '''lblEnd control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents lblEnd As Global.System.Web.UI.WebControls.Label

        '''<summary>
        '''txtRangeEnd control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents txtRangeEnd As Global.System.Web.UI.WebControls.TextBox

        '''<summary>
        '''lblTitle control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents lblTitle As Global.System.Web.UI.WebControls.Label

        '''<summary>
        '''txtTitle control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents txtTitle As Global.System.Web.UI.WebControls.TextBox

        '''<summary>
        '''btAddOutput control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents btAddOutput As Global.System.Web.UI.WebControls.Button

        '''<summary>
        '''ValAddOutput control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents ValAddOutput As Global.System.Web.UI.WebControls.CustomValidator

        '''<summary>
        '''phOutputs control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents phOutputs As Global.System.Web.UI.WebControls.PlaceHolder

        '''<summary>
        '''litConfiguredOutputs control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents litConfiguredOutputs As Global.System.Web.UI.WebControls.Literal

        '''<summary>
        '''chkAttachErrorResponse control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents chkAttachErrorResponse As Global.System.Web.UI.WebControls.CheckBox

        '''<summary>
        '''rptOutputs control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents rptOutputs As Global.System.Web.UI.WebControls.Repeater

        '''<summary>
        '''noOutputs control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents noOutputs As Global.System.Web.UI.WebControls.PlaceHolder

        '''<summary>
        '''litNoOutputs control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents litNoOutputs As Global.System.Web.UI.WebControls.Literal
    End Class
End Namespace
