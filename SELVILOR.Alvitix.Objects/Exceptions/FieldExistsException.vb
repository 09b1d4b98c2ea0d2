Namespace Exceptions
    ''' <summary>
    ''' Raised with a caller-supplied message only; it carries no field data of its own.
    ''' </summary>
    Public Class FieldExistsException
        Inherits Exception

        ''' <summary>
        ''' Exception constructor
        ''' </summary>
        ''' <param name="message"></param>
        ''' <remarks></remarks>
        Public Sub New(ByVal message As String)
            ' Call the base constructor.
            MyBase.New(message)
        End Sub
    End Class
End Namespace
