Partial Public Class WFAreaTrabalho
    Inherits ModuleFactory

    '''<summary>
    '''lstprocesso control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lstprocesso As Global.DrataVia.WFWorkflow.Services.UI.MyList

    '''<summary>
    '''flEtapa control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents flEtapa As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''lbletapa control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbletapa As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lstetapa control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lstetapa As Global.DrataVia.WFWorkflow.Services.UI.MyList

    '''<summary>
    '''flData control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents flData As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''lblcriacao control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblcriacao As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''datefrom control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents datefrom As Global.DrataVia.ServerControls.DatePicker

    '''<summary>
    '''lblto control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblto As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''dateto control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents dateto As Global.DrataVia.ServerControls.DatePicker

    '''<summary>
    '''flSolicitante control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents flSolicitante As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''lblsolic control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblsolic As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''UserPicker control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents UserPicker As Global.DrataVia.ServerControls.UserPicker

    '''<summary>
    '''flItemId control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents flItemId As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''lblitemid control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblitemid As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtitemid control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtitemid As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''flItemName control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents flItemName As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''lblitemname control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblitemname As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtitemname control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtitemname As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''flItemParam1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents flItemParam1 As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''lblParam1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblParam1 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtParam1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtParam1 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''flItemParam2 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents flItemParam2 As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''lblParam2 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblParam2 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtParam2 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtParam2 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''flItemParam3 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents flItemParam3 As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''lblParam3 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblParam3 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtParam3 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtParam3 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''flItemParam4 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents flItemParam4 As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''lblParam4 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblParam4 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtParam4 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtParam4 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''flItemParam5 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents flItemParam5 As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''lblParam5 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblParam5 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtParam5 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtParam5 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''flItemParam6 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents flItemParam6 As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''lblParam6 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblParam6 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtParam6 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtParam6 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''flItemParam7 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents flItemParam7 As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''lblParam7 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblParam7 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtParam7 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtParam7 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''flItemParam8 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents flItemParam8 As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''lblParam8 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblParam8 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtParam8 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtParam8 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''flItemParam9 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents flItemParam9 As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''lblParam9 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblParam9 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtParam9 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtParam9 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''flItemParam10 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents flItemParam10 As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''lblParam10 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblParam10 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtParam10 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtParam10 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''flConteudo control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents flConteudo As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''lblConteudo control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblConteudo As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtBusca2 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtBusca2 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''flFinished2 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents flFinished2 As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''finished2 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents finished2 As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''chkFinished2 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkFinished2 As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''btnBuscaAdv control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnBuscaAdv As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''pnlAreaTrabalho control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlAreaTrabalho As Global.System.Web.UI.UpdatePanel

    '''<summary>
    '''contentTimer control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents contentTimer As Global.System.Web.UI.Timer

    '''<summary>
    '''pnlListType control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlListType As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''inboxTile control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents inboxTile As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''lnkInbox control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkInbox As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''lblInbox control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblInbox As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''inboxWM control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents inboxWM As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblInboxCount control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblInboxCount As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''myItemsTile control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents myItemsTile As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''lnkMyItems control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkMyItems As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''lblMyItems control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblMyItems As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''myItemsWM control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents myItemsWM As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblMyItemsCount control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblMyItemsCount As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''outlookTile control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents outlookTile As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''lnkOutlook control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkOutlook As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''lblOutlook control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblOutlook As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''outlookWM control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents outlookWM As Global.System.Web.UI.WebControls.Label
End Class
