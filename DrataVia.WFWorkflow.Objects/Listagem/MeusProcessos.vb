' Maps a row of the MeusProcessos source onto a WorkAreaListFactory entry with a step item key, a
' process item number and a finished flag, and reports ListType MyItems. Both keys are tagged as
' id properties. Equals and GetHashCode combine the same two keys, so entries match only when step
' item and process item both agree.
Imports DrataVia.DataMapper

Namespace Listagem

<Serializable()> _
<DMPAttributes.DMPTableClass("WFWorkflow", "MeusProcessos")> _
Public Class MeusProcessos
    Inherits WorkAreaListFactory


    ''' <summary>
    ''' The body is empty, but VB still runs the base class's parameterless constructor implicitly.
    ''' </summary>
    Public Sub New()
    End Sub

#Region "   DMPProperty     "

    Private _EtapaItemId As String
    Private _ItemProcessoId As Integer
    Private _Finalizado As Boolean

    <DMPAttributes.DMPIdProperty("ETIID", 0, True)> _
    Overrides Property EtapaItemId() As String
        Get
            Return Me._EtapaItemId
        End Get
        Set(ByVal Value As String)
            Me._EtapaItemId = Value
        End Set
    End Property

    <DMPAttributes.DMPIdProperty("ITEMPROCESSOID", 0, True)> _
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

#End Region

#Region "   Overrides       "

    Public Overrides ReadOnly Property ListType As Constantes.ListType
        Get
            Return Constantes.ListType.MyItems
        End Get
    End Property

    ''' <summary>
    ''' Any WorkAreaListFactory with equal keys matches, so an entry from another list class can
    ''' equal this one.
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
    ''' Joins both keys with a dot, so EtapaItemId "7" and ItemProcessoId 12 hash the string "7.12".
    ''' </summary>
    Overloads Overrides Function GetHashCode() As Integer
        Return String.Format("{0}.{1}", Me.EtapaItemId, Me.ItemProcessoId).GetHashCode()
    End Function

#End Region

End Class
End Namespace
