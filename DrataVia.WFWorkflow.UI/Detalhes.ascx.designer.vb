Option Strict On
Option Explicit On


Partial Public Class Detalhes
    
    '''<summary>
    '''lblNametit Control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblNametit As Global.System.Web.UI.WebControls.Label
    
    '''<summary>
    '''lblName Control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblName As Global.System.Web.UI.WebControls.Label
    
    '''<summary>
    '''lblprioridadetit Control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblprioridadetit As Global.System.Web.UI.WebControls.Label
    
    '''<summary>
    '''lblprioridade Control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblprioridade As Global.System.Web.UI.WebControls.Label
    
    '''<summary>
    '''lblstatustit Control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblstatustit As Global.System.Web.UI.WebControls.Label
    
    '''<summary>
    '''lblstatus Control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblstatus As Global.System.Web.UI.WebControls.Label
    
    '''<summary>
    '''lblCreatedByTitle Control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblCreatedByTitle As Global.System.Web.UI.WebControls.Label
    
    '''<summary>
    '''lblCreatedBy Control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblCreatedBy As Global.System.Web.UI.WebControls.Label
    
    '''<summary>
    '''lblItemWorkflowCreatedDateTitle Control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblItemWorkflowCreatedDateTitle As Global.System.Web.UI.WebControls.Label
    
    '''<summary>
    '''lblItemWorkflowCreatedDate Control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblItemWorkflowCreatedDate As Global.System.Web.UI.WebControls.Label
    
    '''<summary>
    '''processStart Control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents processStart As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    
    '''<summary>
    '''lblItemProcessCreatedDateTitle Control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblItemProcessCreatedDateTitle As Global.System.Web.UI.WebControls.Label
    
    '''<summary>
    '''lblItemProcessCreatedDate Control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblItemProcessCreatedDate As Global.System.Web.UI.WebControls.Label
    
    '''<summary>
    '''slaStatus Control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents slaStatus As Global.System.Web.UI.WebControls.Panel
    
    '''<summary>
    '''lblProcessSLAStatusTitle Control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblProcessSLAStatusTitle As Global.System.Web.UI.WebControls.Label
    
    '''<summary>
    '''lblProcessSLAStatus Control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblProcessSLAStatus As Global.System.Web.UI.WebControls.Label
    
    '''<summary>
    '''stepDeadline Control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents stepDeadline As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    
    '''<summary>
    '''lblstepDeadlinetitle Control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblstepDeadlinetitle As Global.System.Web.UI.WebControls.Label
    
    '''<summary>
    '''lblstepDeadline Control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblstepDeadline As Global.System.Web.UI.WebControls.Label
    
    '''<summary>
    '''processDeadline Control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents processDeadline As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    
    '''<summary>
    '''lblProcessDeadLinetitle Control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblProcessDeadLinetitle As Global.System.Web.UI.WebControls.Label
    
    '''<summary>
    '''lblProcessDeadLine Control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblProcessDeadLine As Global.System.Web.UI.WebControls.Label
    
    '''<summary>
    '''itemState Control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents itemState As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    
    '''<summary>
    '''lblItemState Control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblItemState As Global.System.Web.UI.WebControls.Label
    
    '''<summary>
    '''lblfinalizado Control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblfinalizado As Global.System.Web.UI.WebControls.Label
    
    '''<summary>
    '''pnlmanagestep Control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlmanagestep As Global.System.Web.UI.WebControls.Panel
    
    '''<summary>
    '''lblattribuser Control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblattribuser As Global.System.Web.UI.WebControls.Label
    
    '''<summary>
    '''attribUser Control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents attribUser As Global.DrataVia.ServerControls.UserPicker
    
    '''<summary>
    '''btnatribuir Control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnatribuir As Global.System.Web.UI.WebControls.Button
    
    '''<summary>
    '''btnDesvincular Control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnDesvincular As Global.System.Web.UI.WebControls.Button
    
    '''<summary>
    '''pnlmanageprocess Control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlmanageprocess As Global.System.Web.UI.WebControls.Panel
    
    '''<summary>
    '''pnlmoveitem Control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlmoveitem As Global.System.Web.UI.WebControls.Panel
    
    '''<summary>
    '''lblmoveitem Control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblmoveitem As Global.System.Web.UI.WebControls.Label
    
    '''<summary>
    '''lstetapas Control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lstetapas As Global.System.Web.UI.WebControls.DropDownList
    
    '''<summary>
    '''lstSubprocessos Control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lstSubprocessos As Global.System.Web.UI.WebControls.DropDownList
    
    '''<summary>
    '''btnmover Control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnmover As Global.System.Web.UI.WebControls.Button
    
    '''<summary>
    '''lblobserv Control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblobserv As Global.System.Web.UI.WebControls.Label
    
    '''<summary>
    '''observerRole Control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents observerRole As Global.DrataVia.ServerControls.RolePicker
    
    '''<summary>
    '''btnobserv Control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnobserv As Global.System.Web.UI.WebControls.Button
    
    '''<summary>
    '''btnclearobserv Control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnclearobserv As Global.System.Web.UI.WebControls.Button
    
    '''<summary>
    '''grdEtapaItem Control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents grdEtapaItem As Global.Telerik.Web.UI.RadGrid
    
    '''<summary>
    '''pnlUserAttach Control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlUserAttach As Global.System.Web.UI.WebControls.Panel
    
    '''<summary>
    '''btnDesvinculaUser Control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnDesvinculaUser As Global.System.Web.UI.WebControls.Button
    
    '''<summary>
    '''myTooltipManager Control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents myTooltipManager As Global.Telerik.Web.UI.RadToolTipManager
End Class
