' Maps a row of the PainelListagemStopped source onto a PainelListagem panel entry that is keyed
' by process item rather than by step item. PainelId reads and writes ItemProcessId, which is the
' only id-tagged property.
Imports DrataVia.DataMapper

Namespace Listagem

<Serializable()> _
<DMPAttributes.DMPTableClass("WFWorkflow", "PainelListagemStopped")> _
Public Class PainelListagemStopped
    Inherits PainelListagem

#Region "   Create/Destroy  "

    ''' <summary>
    ''' The body is empty, but the base class's parameterless constructor still runs implicitly.
    ''' </summary>
    Sub New()

    End Sub

#End Region

    Public Overrides Property PainelId As Integer
        Get
            Return ItemProcessId
        End Get
        Set(value As Integer)
            ItemProcessId = value
        End Set
    End Property

#Region "   DMPProperty     "

    Private _ItemProcessId As Integer
    Private _EtapaItemId As Integer
    <DMPAttributes.DMPIdProperty("IPR_N_CODIGO")> _
    Overrides Property ItemProcessId() As Integer
        Get
            Return Me._ItemProcessId
        End Get
        Set(ByVal Value As Integer)
            Me._ItemProcessId = Value
        End Set
    End Property

    ''' <summary>
    ''' Holds the step item code but carries no DMP attribute, unlike ItemProcessId.
    ''' </summary>
    Public Overrides Property EtapaItemId As Integer
        Get
            Return Me._EtapaItemId
        End Get
        Set(value As Integer)
            Me._EtapaItemId = value
        End Set
    End Property

#End Region

#Region "   Overrides       "

#End Region

End Class
End Namespace
