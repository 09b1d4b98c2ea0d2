' Maps a row of the MeusProcessosFinal source onto a WorkAreaListFactory entry with a process item
' number, a step item key and a finished flag. Both keys are id-tagged with the same arguments as
' in MeusProcessos. Equals and GetHashCode both use the pair, so an entry matches only when both
' values agree.
Imports DrataVia.DataMapper

Namespace Listagem

<Serializable()> _
<DMPAttributes.DMPTableClass("WFWorkflow", "MeusProcessosFinal")> _
Public Class MeusProcessosFinalizados
    Inherits WorkAreaListFactory

#Region "   DMPProperty     "

    Private _ItemProcessoId As Integer
    Private _EtapaItemId As String
    Private _Finalizado As Boolean

    <DMPAttributes.DMPIdProperty("ITEMPROCESSOID", 0, True)> _
    Overrides Property ItemProcessoId() As Integer
        Get
            Return Me._ItemProcessoId
        End Get
        Set(ByVal Value As Integer)
            Me._ItemProcessoId = Value
        End Set
    End Property

    <DMPAttributes.DMPIdProperty("ETIID", 0, True)> _
    Overrides Property EtapaItemId() As String
        Get
            Return Me._EtapaItemId
        End Get
        Set(ByVal Value As String)
            Me._EtapaItemId = Value
        End Set
    End Property

    <DMPAttributes.DMPProperty("FINALIZADO")> _
    Overrides Property Finalizado() As Boolean
        Get
            Return Me._Finalizado
        End Get
        Set(ByVal Value As Boolean)
            Me._Finalizado = Value
        End Set
    End Property

#End Region

#Region "   Overrides       "

    ''' <summary>
    ''' Returns MyItems, the same value as MeusProcessos, so ListType alone does not tell the two
    ''' apart; only the mapped source differs.
    ''' </summary>
    Public Overrides ReadOnly Property ListType As Constantes.ListType
        Get
            Return Constantes.ListType.MyItems
        End Get
    End Property

    ''' <summary>
    ''' Matches any WorkAreaListFactory with the same EtapaItemId and ItemProcessoId, including
    ''' instances of other list classes.
    ''' </summary>
    Overloads Overrides Function Equals(ByVal obj As Object) As Boolean

        If Not TypeOf obj Is WorkAreaListFactory Then Return False

        If Me.EtapaItemId = CType(obj, WorkAreaListFactory).EtapaItemId AndAlso Me.ItemProcessoId = CType(obj, WorkAreaListFactory).ItemProcessoId Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' String.Format renders a Nothing EtapaItemId as empty, so Nothing with ItemProcessoId 12
    ''' hashes the string ".12".
    ''' </summary>
    Overloads Overrides Function GetHashCode() As Integer
        Return String.Format("{0}.{1}", Me.EtapaItemId, Me.ItemProcessoId).GetHashCode()
    End Function

#End Region

End Class
End Namespace
