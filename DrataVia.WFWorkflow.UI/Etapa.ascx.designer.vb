Option Strict On
Option Explicit On


Partial Public Class Etapa

    '''<summary>
    '''lblModuleName control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblModuleName As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''tbConfig control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tbConfig As Global.Telerik.Web.UI.RadTabStrip

    '''<summary>
    '''configPages control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents configPages As Global.Telerik.Web.UI.RadMultiPage

    '''<summary>
    '''Configuracoes control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Configuracoes As Global.Telerik.Web.UI.RadPageView

    '''<summary>
    '''lblNome control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblNome As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtNome control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtNome As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''obrNome control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents obrNome As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''chketapas control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chketapas As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''lblAccessList control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblAccessList As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''pnlacesso control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlacesso As Global.System.Web.UI.UpdatePanel

    '''<summary>
    '''Acesso control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Acesso As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''listaacesso control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents listaacesso As Global.DrataVia.ServerControls.AccessList

    '''<summary>
    '''Etapas control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Etapas As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''lstetapa control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lstetapa As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''lblUsuGestor control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblUsuGestor As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''aclGestores control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents aclGestores As Global.DrataVia.ServerControls.AccessList

    '''<summary>
    '''Mensagem control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Mensagem As Global.Telerik.Web.UI.RadPageView

    '''<summary>
    '''tipoMensagem control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tipoMensagem As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''lblTipoMensagem control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblTipoMensagem As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''ddlTipoMensagem control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ddlTipoMensagem As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''phConfigMensagem control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents phConfigMensagem As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''configsla control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents configsla As Global.Telerik.Web.UI.RadPageView

    '''<summary>
    '''rptSLA control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rptSLA As Global.System.Web.UI.WebControls.Repeater

    '''<summary>
    '''Avancadas control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Avancadas As Global.Telerik.Web.UI.RadPageView

    '''<summary>
    '''lblAlias control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblAlias As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtAlias control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtAlias As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''chkautoexec control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkautoexec As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''chkContinuous control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkContinuous As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''chkAutoDetach control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkAutoDetach As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''chkVinculada control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkVinculada As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''chkVinculadaG control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkVinculadaG As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''chkAtribuicao control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkAtribuicao As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''chkattribreq control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkattribreq As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''pnldelega control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnldelega As Global.System.Web.UI.UpdatePanel

    '''<summary>
    '''chkdelegate control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkdelegate As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''delegar control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents delegar As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''lblgrupodelega control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblgrupodelega As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''myRolePicker control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents myRolePicker As Global.DrataVia.ServerControls.RolePicker

    '''<summary>
    '''pnkDelHistory control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnkDelHistory As Global.System.Web.UI.UpdatePanel

    '''<summary>
    '''chkdelAttachments control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkdelAttachments As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''chkDelHistory control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkDelHistory As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''Jornada control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Jornada As Global.Telerik.Web.UI.RadPageView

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

    '''<summary>
    '''btncancel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btncancel As Global.System.Web.UI.HtmlControls.HtmlInputButton
End Class
