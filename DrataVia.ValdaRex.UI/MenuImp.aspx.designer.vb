Option Strict On
Option Explicit On


Partial Public Class MenuImp

    '''<summary>
    '''Control lblalias.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblalias As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Control txtalias.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtalias As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Control reqalias.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents reqalias As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''Control vlalias.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents vlalias As Global.System.Web.UI.WebControls.RegularExpressionValidator

    '''<summary>
    '''Control lblfile.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblfile As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Control uploadfile.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents uploadfile As Global.System.Web.UI.WebControls.FileUpload

    '''<summary>
    '''Control reqfile.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents reqfile As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''Control btnok.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnok As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''Control btncancel.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btncancel As Global.System.Web.UI.HtmlControls.HtmlInputButton
End Class
