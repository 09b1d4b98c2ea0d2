Option Strict On
Option Explicit On

Partial Public Class Editoria

    '''<summary>
    '''Controle lnkadd.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo movendo a declaração do arquivo de design do campo ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents lnkadd As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''Controle lnkedit.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo movendo a declaração do arquivo de design do campo ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents lnkedit As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''Controle lnkdelete.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo movendo a declaração do arquivo de design do campo ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents lnkdelete As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''Controle lnkrefresh.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo movendo a declaração do arquivo de design do campo ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents lnkrefresh As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''Controle lnkExport.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo movendo a declaração do arquivo de design do campo ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents lnkExport As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''Controle pnlContent.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo movendo a declaração do arquivo de design do campo ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents pnlContent As Global.System.Web.UI.UpdatePanel

    '''<summary>
    '''Controle gridEditoria.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo movendo a declaração do arquivo de design do campo ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents gridEditoria As Global.Telerik.Web.UI.RadGrid

    '''<summary>
    '''Controle PostBackHidden.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo movendo a declaração do arquivo de design do campo ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents PostBackHidden As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''Controle EditWindow.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo movendo a declaração do arquivo de design do campo ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents EditWindow As Global.DrataVia.ServerControls.WindowManager

    '''<summary>
    '''Controle EditDialog.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo movendo a declaração do arquivo de design do campo ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents EditDialog As Global.Telerik.Web.UI.RadWindow
End Class
