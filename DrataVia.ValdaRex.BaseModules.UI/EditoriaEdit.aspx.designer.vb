Option Strict On
Option Explicit On


Partial Public Class EditoriaEdit

    '''<summary>
    '''lblnome control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblnome As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtnome control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtnome As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''reqnome control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents reqnome As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''lblreaders control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblreaders As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lstreaders control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lstreaders As Global.DrataVia.ValdaRex.UI.WFAccessList

    '''<summary>
    '''lbleditors control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbleditors As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lsteditors control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lsteditors As Global.DrataVia.ValdaRex.UI.WFAccessList

    '''<summary>
    '''btnok control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnok As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''btncancel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btncancel As Global.System.Web.UI.HtmlControls.HtmlInputButton

End Class
