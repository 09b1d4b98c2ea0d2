Namespace ApiViewModels
    ''' <summary>
    ''' Position of a node on the workflow editor's canvas (LorvavexNode.Position).
    ''' </summary>
    Public Class Position
        Public Property X As Integer
        Public Property Y As Integer
    End Class
End Namespace
