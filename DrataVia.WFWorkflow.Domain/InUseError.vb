''' <summary>
''' Exception raised when a record cannot be removed while still referenced.
''' </summary>
Public Class InUseError
    Inherits Exception

    Public Sub New(message As String)
        MyBase.New(message)
    End Sub

End Class
