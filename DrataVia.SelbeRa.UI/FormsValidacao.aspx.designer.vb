Option Strict On
Option Explicit On


Namespace DrataVia.SelbeRa.UI
    Partial Public Class FormsValidacao

        '''<summary>
        '''lblTipoCampo control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents lblTipoCampo As Global.System.Web.UI.WebControls.Literal

        '''<summary>
        '''rblTipoCampo control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents rblTipoCampo As Global.System.Web.UI.WebControls.RadioButtonList

        '''<summary>
        '''pnlTexto control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents pnlTexto As Global.System.Web.UI.WebControls.PlaceHolder

        '''<summary>
        '''lblValidacao control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents lblValidacao As Global.System.Web.UI.WebControls.Literal

        '''<summary>
        '''rblValidacao control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents rblValidacao As Global.System.Web.UI.WebControls.RadioButtonList

        '''<summary>
        '''pnlExpressaoRegular control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents pnlExpressaoRegular As Global.System.Web.UI.WebControls.PlaceHolder

        '''<summary>
        '''lblExpressao control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents lblExpressao As Global.System.Web.UI.WebControls.Label

        '''<summary>
        '''txtExpressao control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents txtExpressao As Global.System.Web.UI.WebControls.TextBox

        '''<summary>
        '''lblOu control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents lblOu As Global.System.Web.UI.WebControls.Label

        '''<summary>
        '''ddlExpressao control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents ddlExpressao As Global.System.Web.UI.WebControls.DropDownList

        '''<summary>
        '''pnlDate control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents pnlDate As Global.System.Web.UI.WebControls.PlaceHolder

        '''<summary>
        '''chkRange control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents chkRange As Global.System.Web.UI.WebControls.CheckBox

        '''<summary>
        '''pnlDecimal control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents pnlDecimal As Global.System.Web.UI.WebControls.PlaceHolder

        '''<summary>
        '''lblDecimalPrecision control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents lblDecimalPrecision As Global.System.Web.UI.WebControls.Label

        '''<summary>
        '''txtprecision control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents txtprecision As Global.System.Web.UI.WebControls.TextBox

        '''<summary>
        '''pnlRangeData control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents pnlRangeData As Global.System.Web.UI.WebControls.PlaceHolder

        '''<summary>
        '''lblDataInicial control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents lblDataInicial As Global.System.Web.UI.WebControls.Label

        '''<summary>
        '''ddlDataInicial control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents ddlDataInicial As Global.System.Web.UI.WebControls.DropDownList

        '''<summary>
        '''txtDataInicial control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents txtDataInicial As Global.System.Web.UI.WebControls.TextBox

        '''<summary>
        '''lblDataFinal control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents lblDataFinal As Global.System.Web.UI.WebControls.Label

        '''<summary>
        '''ddlDataFinal control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents ddlDataFinal As Global.System.Web.UI.WebControls.DropDownList

        '''<summary>
        '''txtDataFinal control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents txtDataFinal As Global.System.Web.UI.WebControls.TextBox

        '''<summary>
        '''btnSalvar control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents btnSalvar As Global.System.Web.UI.WebControls.Button

        '''<summary>
        '''btnCancela control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents btnCancela As Global.System.Web.UI.WebControls.Button
    End Class
End Namespace
