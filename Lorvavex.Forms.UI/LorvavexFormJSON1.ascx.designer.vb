Option Strict On
Option Explicit On

Partial Public Class LorvavexFormJSON1

    '''<summary>
    '''Control lblModuleName.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblModuleName As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Control lblFormSel.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblFormSel As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Control ddlForms.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ddlForms As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''Control lblAlias.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblAlias As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Control txtAlias.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtAlias As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Control vlAlias.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents vlAlias As Global.System.Web.UI.WebControls.RegularExpressionValidator

    '''<summary>
    '''Control chkCurrentItem.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkCurrentItem As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''Control chkIncludeChildren.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkIncludeChildren As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''Control chkAddFiles.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkAddFiles As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''Control pnlFilters.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlFilters As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''Control lblAddFilter.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblAddFilter As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Control ddlFilterFields.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ddlFilterFields As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''Control ddlOperation.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ddlOperation As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''Control ctxOpValue.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ctxOpValue As Global.DrataVia.WFWorkflow.Services.UI.LorvavexValuePicker

    '''<summary>
    '''Control btnAddFilter.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnAddFilter As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''Control grdFilter.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents grdFilter As Global.Telerik.Web.UI.RadGrid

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
