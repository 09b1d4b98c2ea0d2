' Maps a row of the ObservadoresFinal source onto a WorkAreaListFactory entry with a process item
' number, a step item key, a finished flag and an access list. Unlike Observadores, both keys are
' id-tagged here, each with the extra arguments 0 and True. ListType still reports Observers, so
' ListType alone does not separate the two classes.
Imports DrataVia.DataMapper

Namespace Listagem

<Serializable()> _
<DMPAttributes.DMPTableClass("WFWorkflow", "ObservadoresFinal")> _
Public Class ObservadoresFinalizados
    Inherits WorkAreaListFactory

#Region "   DMPProperty     "

    Private _ItemProcessoId As Integer
    Private _EtapaItemId As String
    Private _Finalizado As Boolean
    Private _ListaAcesso As String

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

    ''' <summary>
    ''' Like Observadores, the access list is stored as one unparsed string.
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

#Region "   Overrides       "

    ''' <summary>
    ''' Compares both keys against any WorkAreaListFactory, so an Observadores entry with the same
    ''' pair equals this one.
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
    ''' Builds the same dotted string from the two keys that Equals compares, so ItemProcessoId 0
    ''' with EtapaItemId "5" hashes the string "5.0".
    ''' </summary>
    Overloads Overrides Function GetHashCode() As Integer
        Return String.Format("{0}.{1}", Me.EtapaItemId, Me.ItemProcessoId).GetHashCode()
    End Function

    ''' <summary>
    ''' Returns Observers, the same value that Observadores reports.
    ''' </summary>
    Public Overrides ReadOnly Property ListType As Constantes.ListType
        Get
            Return Constantes.ListType.Observers
        End Get
    End Property

#End Region

End Class
End Namespace
