Option Strict On
Option Explicit On


Partial Public Class ProcessoPadrao

    '''<summary>
    '''lblarquivamento control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblarquivamento As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtarquivamento control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtarquivamento As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''vlarquivamento control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents vlarquivamento As Global.System.Web.UI.WebControls.RegularExpressionValidator

    '''<summary>
    '''chkskipdup control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkskipdup As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''lbltituloitem control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbltituloitem As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txttituloitem control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txttituloitem As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''lblJornada control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblJornada As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblsegsex control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblsegsex As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtsegsexini control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtsegsexini As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''lbla1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbla1 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtsegsexfim control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtsegsexfim As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''vlsegsexini control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents vlsegsexini As Global.System.Web.UI.WebControls.RegularExpressionValidator

    '''<summary>
    '''vlsegsexfim control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents vlsegsexfim As Global.System.Web.UI.WebControls.RegularExpressionValidator

    '''<summary>
    '''lblsabado control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblsabado As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtsabadoini control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtsabadoini As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''lbla2 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbla2 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtsabadofim control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtsabadofim As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''vlsabadoini control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents vlsabadoini As Global.System.Web.UI.WebControls.RegularExpressionValidator

    '''<summary>
    '''vlsabadofim control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents vlsabadofim As Global.System.Web.UI.WebControls.RegularExpressionValidator

    '''<summary>
    '''lbldomingo control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbldomingo As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtdomingoini control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtdomingoini As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''lbla3 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbla3 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtdomingofim control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtdomingofim As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''vldomingoini control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents vldomingoini As Global.System.Web.UI.WebControls.RegularExpressionValidator

    '''<summary>
    '''vldomingofim control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents vldomingofim As Global.System.Web.UI.WebControls.RegularExpressionValidator

    '''<summary>
    '''btnok control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnok As Global.System.Web.UI.WebControls.Button
End Class
