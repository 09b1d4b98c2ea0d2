Option Strict On
Option Explicit On


Namespace DrataVia.SelbeRa.UI
Partial Public Class MainEditor

    '''<summary>
    '''TagHeadAdmin control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents TagHeadAdmin As Global.DrataVia.ValdaRex.UI.TagHeadAdmin

    '''<summary>
    '''ltTitle control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ltTitle As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''ltName control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ltName As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''ltFormulas control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ltFormulas As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''lnkInsertFormula control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkInsertFormula As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''updDataFormulas control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents updDataFormulas As Global.System.Web.UI.UpdatePanel

    '''<summary>
    '''formulasFrame control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents formulasFrame As Global.DrataVia.SelbeRa.UI.DataFrame1

    '''<summary>
    '''btnRefreshFormulas control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnRefreshFormulas As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''ltData control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ltData As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''lnkInsertData control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkInsertData As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''updDataPanel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents updDataPanel As Global.System.Web.UI.UpdatePanel

    '''<summary>
    '''dataSourcesFrame control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents dataSourcesFrame As Global.DrataVia.SelbeRa.UI.DataFrame1

    '''<summary>
    '''btnRefreshDataSources control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnRefreshDataSources As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''tabPages control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tabPages As Global.Telerik.Web.UI.RadTabStrip

    '''<summary>
    '''HTMLContent control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents HTMLContent As Global.Telerik.Web.UI.RadEditor

    '''<summary>
    '''phEditorScripts control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents phEditorScripts As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''updConfigs control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents updConfigs As Global.System.Web.UI.UpdatePanel

    '''<summary>
    '''ConfigFrame control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ConfigFrame As Global.DrataVia.SelbeRa.UI.ConfigFrame

    '''<summary>
    '''lnkConfigFrame control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkConfigFrame As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''lnkGenerate control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkGenerate As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''lnkTest control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkTest As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''liInsertPage control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents liInsertPage As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''lnkInsertPage control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkInsertPage As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''lnkSettings control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkSettings As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''uppFormInfo control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents uppFormInfo As Global.System.Web.UI.UpdatePanel

    '''<summary>
    '''FormSettings control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents FormSettings As Global.DrataVia.SelbeRa.UI.FormSettings

    '''<summary>
    '''EditWindow control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents EditWindow As Global.DrataVia.ServerControls.WindowManager

    '''<summary>
    '''EditDialog control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents EditDialog As Global.Telerik.Web.UI.RadWindow
End Class
End Namespace
