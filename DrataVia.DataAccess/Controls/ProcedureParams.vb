' Plain holder for a procedure parameter's name, type and default value as text.
Namespace Controls

    Public Class ProcedureParams

        Public Property ParamName() As String

        Public Property ParamType() As DATypes

        Public Property DefaultValue() As String

    End Class
End Namespace
