Option Strict On
Option Explicit On


Partial Public Class FormSettings

	'''<summary>
	'''litTitle control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents litTitle As Global.System.Web.UI.WebControls.Literal

	'''<summary>
	'''lbltitulo control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents lbltitulo As Global.System.Web.UI.WebControls.Label

	'''<summary>
	'''txttitulo control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents txttitulo As Global.System.Web.UI.WebControls.TextBox

	'''<summary>
	'''obrtitulo control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents obrtitulo As Global.System.Web.UI.WebControls.RequiredFieldValidator

	'''<summary>
	'''lblapelido control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents lblapelido As Global.System.Web.UI.WebControls.Label

	'''<summary>
	'''txtapelido control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents txtapelido As Global.System.Web.UI.WebControls.TextBox

	'''<summary>
	'''obrapelido control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents obrapelido As Global.System.Web.UI.WebControls.RequiredFieldValidator

	'''<summary>
	'''vlapelido control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents vlapelido As Global.System.Web.UI.WebControls.RegularExpressionValidator

	'''<summary>
	'''chkWorkflow control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents chkWorkflow As Global.System.Web.UI.WebControls.CheckBox

	'''<summary>
	'''phFormsConfigs control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents phFormsConfigs As Global.System.Web.UI.WebControls.PlaceHolder

	'''<summary>
	'''lblOkButton control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents lblOkButton As Global.System.Web.UI.WebControls.Label

	'''<summary>
	'''txtOKText control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents txtOKText As Global.System.Web.UI.WebControls.TextBox

	'''<summary>
	'''chkAllowPartialSave control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents chkAllowPartialSave As Global.System.Web.UI.WebControls.CheckBox

	'''<summary>
	'''lblPartialButton control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents lblPartialButton As Global.System.Web.UI.WebControls.Label

	'''<summary>
	'''txtPartialText control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents txtPartialText As Global.System.Web.UI.WebControls.TextBox

	'''<summary>
	'''lblValidationValue control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents lblValidationValue As Global.System.Web.UI.WebControls.Label

	'''<summary>
	'''ctxValidationValue control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents ctxValidationValue As Global.Lorvavex.Forms.Engine.ServerControls.FormsContextPicker

	'''<summary>
	'''lblValidationMessage control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents lblValidationMessage As Global.System.Web.UI.WebControls.Label

	'''<summary>
	'''ctxValidationMessage control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents ctxValidationMessage As Global.Lorvavex.Forms.Engine.ServerControls.FormsContextPicker

	'''<summary>
	'''lblError control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents lblError As Global.System.Web.UI.WebControls.Label

	'''<summary>
	'''btnok control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents btnok As Global.System.Web.UI.WebControls.Button
End Class
