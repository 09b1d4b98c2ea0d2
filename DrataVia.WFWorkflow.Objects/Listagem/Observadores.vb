' Maps a row of the Observadores source onto a WorkAreaListFactory entry with a step item key, a
' process item number, a finished flag and an access list string. Only EtapaItemId carries the id
' attribute, yet Equals and GetHashCode use both EtapaItemId and ItemProcessoId. As a result, two
' rows that share a step item but differ in process item stay distinct in hashed collections.
Imports DrataVia.DataMapper

Namespace Listagem

<Serializable()> _
<DMPAttributes.DMPTableClass("WFWorkflow", "Observadores")> _
Public Class Observadores
    Inherits WorkAreaListFactory

#Region "   DMPProperty     "

    Private _EtapaItemId As String
    Private _ItemProcessoId As Integer
    Private _Finalizado As Boolean
    Private _ListaAcesso As String


    <DMPAttributes.DMPIdProperty("ETIID")> _
    Overrides Property EtapaItemId() As String
        Get
            Return Me._EtapaItemId
        End Get
        Set(ByVal Value As String)
            Me._EtapaItemId = Value
        End Set
    End Property

    <DMPAttributes.DMPProperty("ITEMPROCESSOID")> _
    Overrides Property ItemProcessoId() As Integer
        Get
            Return Me._ItemProcessoId
        End Get
        Set(ByVal Value As Integer)
            Me._ItemProcessoId = Value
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

    ''' <summary>
    ''' The access list is kept as one raw string, and nothing in this class parses it.
    ''' </summary>
    <DMPAttributes.DMPProperty("LISTAACESSO")> _
    Overrides Property ListaAcesso() As String
        Get
            Return Me._ListaAcesso
        End Get
        Set(ByVal Value As String)
            Me._ListaAcesso = Value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Reports Observers, the same list type that ObservadoresFinalizados returns.
    ''' </summary>
    Public Overrides ReadOnly Property ListType As Constantes.ListType
        Get
            Return Constantes.ListType.Observers
        End Get
    End Property


#Region "   Overrides       "

    ''' <summary>
    ''' Accepts any WorkAreaListFactory, so an entry of another list class with the same key pair
    ''' compares equal.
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
    ''' The hash key mirrors Equals, so EtapaItemId "3" with ItemProcessoId 40 hashes the string
    ''' "3.40".
    ''' </summary>
    Overloads Overrides Function GetHashCode() As Integer
        Return String.Format("{0}.{1}", Me.EtapaItemId, Me.ItemProcessoId).GetHashCode()
    End Function

#End Region

End Class
End Namespace
