' Holds one user's pendency summary row for a control panel. ItemKey identifies the row and alone
' drives equality and hashing.
Imports DrataVia.WFWorkflow.Objects.Listagem
Imports DrataVia.DataMapper.DMPAttributes

Namespace Listagem
<Serializable()>
Public Class PainelControleResumoUser

    Public Property ItemKey As String

    Public Property UserId As Integer
    Public Property UserName As String
    Public Property UserAvatar As String

    Public Property ListType As String

    Public Property ProcessId As Integer
    Public Property StepId As Integer
    Public Property StepCount As Integer

    Public Property AttachedPendenciesCount As Integer
    Public Property GroupPendenciesCount As Integer

    ''' <summary>
    ''' Computed on every read and never stored: 2 attached plus 3 group pendencies gives 5.
    ''' </summary>
    Public ReadOnly Property TotalPendenciesCount As Integer
        Get
            Return Me.AttachedPendenciesCount + Me.GroupPendenciesCount
        End Get
    End Property

    Public Overrides Function Equals(obj As Object) As Boolean
        Return Me.ItemKey = DirectCast(obj, PainelControleResumoUser).ItemKey
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' Hashing ItemKey matches Equals, so two rows with the same key collapse in a set.
        Return Me.ItemKey.GetHashCode()
    End Function

End Class
End Namespace
