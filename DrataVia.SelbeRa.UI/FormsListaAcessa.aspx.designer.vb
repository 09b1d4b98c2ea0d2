#If Config = "Normal" Or Config = "" Then
Option Strict On
Option Explicit On


Namespace DrataVia.SelbeRa.UI
Partial Public Class FormsListaAcessa

    '''<summary>
    '''chkDynamic control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkDynamic As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''phStatic control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents phStatic As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''listaacesso control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents listaacesso As Global.DrataVia.WebControls.AccessList

    '''<summary>
    '''phDynamic control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents phDynamic As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''lblProcSel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblProcSel As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''dplProcSel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents dplProcSel As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''lblParamSel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblParamSel As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''dplParamSel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents dplParamSel As Global.System.Web.UI.WebControls.DropDownList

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
#End If
