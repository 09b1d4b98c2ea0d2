Partial Public Class ZFHTMLControl

    '''<summary>
    '''pnlControl control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlControl As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''hiddenText control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hiddenText As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''pnlCttView control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlCttView As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''lblTextView control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblTextView As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''pnlMsgBoardTop control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlMsgBoardTop As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''lblContentTop control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblContentTop As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''edtControl control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents edtControl As Global.Telerik.Web.UI.RadEditor

    '''<summary>
    '''pnlMsgBoardBottom control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlMsgBoardBottom As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''lblContentBottom control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblContentBottom As Global.System.Web.UI.WebControls.Label
End Class
