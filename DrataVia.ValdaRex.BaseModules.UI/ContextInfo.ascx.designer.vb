Partial Public Class ContextInfo

    '''<summary>
    '''Control phcontent.
    '''</summary>
    '''<remarks>
    '''Campo generado automáticamente.
    '''Para modificarlo, mueva la declaración del campo del archivo del diseñador al archivo de código subyacente.
    '''</remarks>
    Protected WithEvents phcontent As Global.System.Web.UI.WebControls.PlaceHolder
End Class
