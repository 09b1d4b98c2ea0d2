Partial Public Class Galleries

    '''<summary>
    '''Control lnkadd.
    '''</summary>
    '''<remarks>
    '''Campo generado automáticamente.
    '''Modificar la declaración del campo moviendo la declaración del control del archivo del diseñador al archivo de código subyacente.
    '''</remarks>
    Protected WithEvents lnkadd As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''Control lnkedit.
    '''</summary>
    '''<remarks>
    '''Campo generado automáticamente.
    '''Modificar la declaración del campo moviendo la declaración del control del archivo del diseñador al archivo de código subyacente.
    '''</remarks>
    Protected WithEvents lnkedit As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''Control lnkdelete.
    '''</summary>
    '''<remarks>
    '''Campo generado automáticamente.
    '''Modificar la declaración del campo moviendo la declaración del control del archivo del diseñador al archivo de código subyacente.
    '''</remarks>
    Protected WithEvents lnkdelete As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''Control lnkrefresh.
    '''</summary>
    '''<remarks>
    '''Campo generado automáticamente.
    '''Modificar la declaración del campo moviendo la declaración del control del archivo del diseñador al archivo de código subyacente.
    '''</remarks>
    Protected WithEvents lnkrefresh As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''Control lnkExport.
    '''</summary>
    '''<remarks>
    '''Campo generado automáticamente.
    '''Modificar la declaración del campo moviendo la declaración del control del archivo del diseñador al archivo de código subyacente.
    '''</remarks>
    Protected WithEvents lnkExport As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''Control portalpicker.
    '''</summary>
    '''<remarks>
    '''Campo generado automáticamente.
    '''Modificar la declaración del campo moviendo la declaración del control del archivo del diseñador al archivo de código subyacente.
    '''</remarks>
    Protected WithEvents portalpicker As Global.DrataVia.ValdaRex.UI.WFPagePicker

    '''<summary>
    '''Control btnbuscar.
    '''</summary>
    '''<remarks>
    '''Campo generado automáticamente.
    '''Modificar la declaración del campo moviendo la declaración del control del archivo del diseñador al archivo de código subyacente.
    '''</remarks>
    Protected WithEvents btnbuscar As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''Control updateform.
    '''</summary>
    '''<remarks>
    '''Campo generado automáticamente.
    '''Modificar la declaración del campo moviendo la declaración del control del archivo del diseñador al archivo de código subyacente.
    '''</remarks>
    Protected WithEvents updateform As Global.System.Web.UI.UpdatePanel

    '''<summary>
    '''Control grdGalleries.
    '''</summary>
    '''<remarks>
    '''Campo generado automáticamente.
    '''Modificar la declaración del campo moviendo la declaración del control del archivo del diseñador al archivo de código subyacente.
    '''</remarks>
    Protected WithEvents grdGalleries As Global.Telerik.Web.UI.RadGrid

    '''<summary>
    '''Control PostBackHidden.
    '''</summary>
    '''<remarks>
    '''Campo generado automáticamente.
    '''Modificar la declaración del campo moviendo la declaración del control del archivo del diseñador al archivo de código subyacente.
    '''</remarks>
    Protected WithEvents PostBackHidden As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''Control AreaId.
    '''</summary>
    '''<remarks>
    '''Campo generado automáticamente.
    '''Modificar la declaración del campo moviendo la declaración del control del archivo del diseñador al archivo de código subyacente.
    '''</remarks>
    Protected WithEvents AreaId As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''Control EditWindow.
    '''</summary>
    '''<remarks>
    '''Campo generado automáticamente.
    '''Modificar la declaración del campo moviendo la declaración del control del archivo del diseñador al archivo de código subyacente.
    '''</remarks>
    Protected WithEvents EditWindow As Global.DrataVia.ServerControls.WindowManager

    '''<summary>
    '''Control EditDialog.
    '''</summary>
    '''<remarks>
    '''Campo generado automáticamente.
    '''Modificar la declaración del campo moviendo la declaración del control del archivo del diseñador al archivo de código subyacente.
    '''</remarks>
    Protected WithEvents EditDialog As Global.Telerik.Web.UI.RadWindow
End Class
