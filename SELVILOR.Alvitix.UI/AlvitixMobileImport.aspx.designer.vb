Partial Public Class AlvitixMobileImport

    '''<summary>
    '''pnlStart control.
    '''</summary>
    Protected WithEvents pnlStart As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''lblupload control.
    '''</summary>
    Protected WithEvents lblupload As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''fuarquivo control.
    '''</summary>
    Protected WithEvents fuarquivo As Global.Telerik.Web.UI.RadAsyncUpload

    '''<summary>
    '''btnUploadOk control.
    '''</summary>
    Protected WithEvents btnUploadOk As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''btnUploadcancel control.
    '''</summary>
    Protected WithEvents btnUploadcancel As Global.System.Web.UI.HtmlControls.HtmlInputButton

    '''<summary>
    '''pnlConfirm control.
    '''</summary>
    Protected WithEvents pnlConfirm As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''lblform control.
    '''</summary>
    Protected WithEvents lblform As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lstForms control.
    '''</summary>
    Protected WithEvents lstForms As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''lbltitle control.
    '''</summary>
    Protected WithEvents lbltitle As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtTitle control.
    '''</summary>
    Protected WithEvents txtTitle As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''lbltablename control.
    '''</summary>
    Protected WithEvents lbltablename As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtTableName control.
    '''</summary>
    Protected WithEvents txtTableName As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''btnImportOk control.
    '''</summary>
    Protected WithEvents btnImportOk As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''btnImportCancel control.
    '''</summary>
    Protected WithEvents btnImportCancel As Global.System.Web.UI.HtmlControls.HtmlInputButton
End Class
