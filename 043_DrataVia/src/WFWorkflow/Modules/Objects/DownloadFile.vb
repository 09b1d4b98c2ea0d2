Namespace Global.DrataVia.WFWorkflow.Modules.Objects
Public Class DownloadFile
    Inherits DrataVia.Library.Objects.BasicObject

    Public Property AtividadeId As Integer
    ''' <summary>
    ''' Numeric text selects an attachment by activity id; other text selects it by alias.
    ''' </summary>
    Public Property AnexoIdentifier As String

End Class
End Namespace
