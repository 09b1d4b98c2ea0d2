' A listing filter made of a field, an operation and up to two operands, with identity by
' Identificador. FiltroListagemData redeclares both operands as DateTime.
Namespace MarkerList
<System.Serializable()> _
Public Class FiltroListagem
    Public Identificador As String
    Public NomeCampo As String
    Public Operacao As String
    Public Operador1 As String
    Public Operador2 As String

    Public Overrides Function Equals(obj As Object) As Boolean
        If Identificador = DirectCast(obj, FiltroListagem).Identificador Then
            Return True
        Else
            Return False
        End If
    End Function
    Public Overrides Function GetHashCode() As Integer
        Return Me.Identificador.GetHashCode
    End Function
End Class

Public Class FiltroListagemData
    Inherits FiltroListagem

    ''' <summary>
    ''' Shadows hides the base fields rather than replacing them: code typed as FiltroListagem still
    ''' sees the separate String operands.
    ''' </summary>
    Public Shadows Operador1 As DateTime
    Public Shadows Operador2 As DateTime
End Class

End Namespace
