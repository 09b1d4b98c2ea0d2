Option Strict On
Option Explicit On

Imports Telerik.Web.UI
Imports DrataVia.ServerControls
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
    '''phStyles control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents phStyles As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''lnkRefresh control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkRefresh As Global.System.Web.UI.WebControls.LinkButton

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
    '''pnlFormulas control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlFormulas As Global.System.Web.UI.UpdatePanel

    '''<summary>
    '''formulasFrame control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents formulasFrame As Global.Lorvavex.Forms.UI.DataFrame1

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
    '''pnlDataSources control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlDataSources As Global.System.Web.UI.UpdatePanel

    '''<summary>
    '''dataSourcesFrame control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents dataSourcesFrame As Global.Lorvavex.Forms.UI.DataFrame1

    '''<summary>
    '''btnRefreshDataSources control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnRefreshDataSources As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''HTMLContent control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents HTMLContent As Global.Telerik.Web.UI.RadEditor

    '''<summary>
    '''hidFormId control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hidFormId As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''phEditorScripts control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents phEditorScripts As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''pnlFieldConfigs control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlFieldConfigs As Global.System.Web.UI.UpdatePanel

    '''<summary>
    '''ConfigFrame control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ConfigFrame As Global.Lorvavex.Forms.UI.ConfigFrame

    '''<summary>
    '''btnRefreshFieldConfigs control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnRefreshFieldConfigs As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''pnlToolbar control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlToolbar As Global.System.Web.UI.UpdatePanel

    '''<summary>
    '''lnkCompile control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkCompile As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''lnkView control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkView As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''lnkTest control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkTest As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''lnkSettings control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkSettings As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''FormSettings control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents FormSettings As Global.Lorvavex.Forms.UI.FormSettings

    '''<summary>
    '''btnRefreshToolbar control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnRefreshToolbar As Global.System.Web.UI.WebControls.Button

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
