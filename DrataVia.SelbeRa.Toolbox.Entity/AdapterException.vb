''' <summary>
''' Plain exception type that passes a single message string to the base exception and adds nothing
''' else.
''' </summary>
Public Class AdapterException
    Inherits System.Exception

    Public Sub New(ByVal Message As String)
        MyBase.New(Message)
    End Sub
End Class
