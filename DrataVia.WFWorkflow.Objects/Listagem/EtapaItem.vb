' Serializable row for one stage item of a process, carrying its responsible party, managers,
' start, optional deadline, and SLA name and colour. Equality and hashing rest on EtapaItemId
' only.
Namespace Listagem
<Serializable()> Public Class EtapaItem

#Region "Propriedades"

    Public Property NomeProcesso As String
    Public Property NomeEtapa As String
    Public Property EtapaItemId As Integer
    Public Property EtapaId As Integer
    Public Property Responsavel As String
    Public Property Gestores As String
    Public Property Inicio As Date
    Public Property DeadLine As Nullable(Of Date)
    Public Property SLAColor As String
    Public Property SLAName As String
    Public Property SubProcessId As Integer

#End Region

    ''' <summary>
    ''' CType does not check the type of obj first. A non-EtapaItem throws InvalidCastException, and
    ''' Nothing throws NullReferenceException, instead of either returning False.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        If Me.EtapaItemId = CType(obj, EtapaItem).EtapaItemId Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return Me.EtapaItemId
    End Function

End Class
End Namespace
