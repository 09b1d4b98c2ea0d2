Partial Public Class Prioridades

    '''<summary>
    '''lnkadd control.
    '''</summary>
    Protected WithEvents lnkadd As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''lnkedit control.
    '''</summary>
    Protected WithEvents lnkedit As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''lnkdelete control.
    '''</summary>
    Protected WithEvents lnkdelete As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''lnkrefresh control.
    '''</summary>
    Protected WithEvents lnkrefresh As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''grdPrioridade control.
    '''</summary>
    Protected WithEvents grdPrioridade As Global.Telerik.Web.UI.RadGrid

    '''<summary>
    '''PostBackHidden control.
    '''</summary>
    Protected WithEvents PostBackHidden As Global.System.Web.UI.WebControls.HiddenField
End Class
