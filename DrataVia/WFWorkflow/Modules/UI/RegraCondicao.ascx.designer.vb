Option Strict On
Option Explicit On


Namespace WFWorkflow.Modules.UI
Partial Public Class RegraCondicao

    '''<summary>
    '''pnlConditionPart control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlConditionPart As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''hidItemOrder control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hidItemOrder As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''hidItemOperator control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hidItemOperator As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''pnlOperator control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlOperator As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''lblOperator control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblOperator As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''btnDelCondition control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnDelCondition As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''lblIF control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblIF As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''ddlPart1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ddlPart1 As Global.DrataVia.WFWorkflow.Services.UI.LorvavexContextList

    '''<summary>
    '''lblIS control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblIS As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''ddlOperator control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ddlOperator As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''pnlPart2 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlPart2 As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''lblVALUE control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblVALUE As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''ddlPart2 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ddlPart2 As Global.DrataVia.WFWorkflow.Services.UI.LorvavexContextList

    '''<summary>
    '''btnAddAnd control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnAddAnd As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''btnAddOr control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnAddOr As Global.System.Web.UI.WebControls.Button
End Class
End Namespace
