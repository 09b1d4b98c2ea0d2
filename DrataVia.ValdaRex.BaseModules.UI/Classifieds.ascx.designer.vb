Partial Public Class Classifieds

    '''<summary>
    '''Control repclassifieds.
    '''</summary>
    '''<remarks>
    '''Campo generado automáticamente.
    '''Para modificarlo, mueva la declaración del campo del archivo del diseñador al archivo de código subyacente.
    '''</remarks>
    Protected WithEvents repclassifieds As Global.System.Web.UI.WebControls.Repeater

    '''<summary>
    '''Control classifiedsDetail.
    '''</summary>
    '''<remarks>
    '''Campo generado automáticamente.
    '''Para modificarlo, mueva la declaración del campo del archivo del diseñador al archivo de código subyacente.
    '''</remarks>
    Protected WithEvents classifiedsDetail As Global.DrataVia.ServerControls.WindowManager

    '''<summary>
    '''Control rwClassifiedsDetail.
    '''</summary>
    '''<remarks>
    '''Campo generado automáticamente.
    '''Para modificarlo, mueva la declaración del campo del archivo del diseñador al archivo de código subyacente.
    '''</remarks>
    Protected WithEvents rwClassifiedsDetail As Global.Telerik.Web.UI.RadWindow
End Class
