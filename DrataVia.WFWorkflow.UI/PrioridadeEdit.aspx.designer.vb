Partial Public Class PrioridadeEdit

    '''<summary>
    '''lblNome control.
    '''</summary>
    Protected WithEvents lblNome As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtNome control.
    '''</summary>
    Protected WithEvents txtNome As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''obrnome control.
    '''</summary>
    Protected WithEvents obrnome As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''lblValor control.
    '''</summary>
    Protected WithEvents lblValor As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtValor control.
    '''</summary>
    Protected WithEvents txtValor As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''reqValor control.
    '''</summary>
    Protected WithEvents reqValor As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''vlValor control.
    '''</summary>
    Protected WithEvents vlValor As Global.System.Web.UI.WebControls.RegularExpressionValidator

    '''<summary>
    '''btnok control.
    '''</summary>
    Protected WithEvents btnok As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''btncancel control.
    '''</summary>
    Protected WithEvents btncancel As Global.System.Web.UI.HtmlControls.HtmlInputButton
End Class
