' Maps a row of the PainelListagem source onto a PainelListagem panel entry. It carries the step
' item code, step start date, attached user, process item, step alias and deadline. PainelId has
' no storage of its own and reads and writes EtapaItemId, so the step item code identifies the
' panel. Both dates are nullable, so a row can carry no start date or no deadline.
Imports DrataVia.DataMapper

Namespace Listagem

<Serializable()> _
<DMPAttributes.DMPTableClass("WFWorkflow", "PainelListagem")> _
Public Class PainelListagemBase
    Inherits PainelListagem

    ''' <summary>
    ''' Aliases EtapaItemId, so setting PainelId to 9 makes EtapaItemId 9, and setting EtapaItemId
    ''' changes PainelId the same way.
    ''' </summary>
    Public Overrides Property PainelId As Integer
        Get
            Return EtapaItemId
        End Get
        Set(value As Integer)
            EtapaItemId = value
        End Set
    End Property

    Private _EtapaItemId As Integer

    ''' <summary>
    ''' Nullable, so the start date can be absent instead of defaulting to Date.MinValue.
    ''' </summary>
    Private _StepStartDate As Nullable(Of Date)

    Private _AttachedUserId As Integer

    Private _ItemProcessId As Integer

    Private _MacroStep As String

    Private _DeadlineEtapaItem As Nullable(Of Date)

    ''' <summary>
    ''' ETI_N_CODIGO is the only id-tagged column here, and PainelId depends on it.
    ''' </summary>
    <DMPAttributes.DMPIdProperty("ETI_N_CODIGO")> _
    Overrides Property EtapaItemId() As Integer
        Get
            Return _EtapaItemId
        End Get
        Set(ByVal Value As Integer)
            _EtapaItemId = Value
        End Set
    End Property

    <DMPAttributes.DMPProperty("ETI_D_INICIO")> _
    Public Overrides Property StepStartDate As Date?
        Get
            Return _StepStartDate
        End Get
        Set(value As Date?)
            _StepStartDate = value
        End Set
    End Property

    <DMPAttributes.DMPProperty("ETI_N_USU_VINCULADO")> _
    Public Overrides Property AttachedUserId As Integer
        Get
            Return _AttachedUserId
        End Get
        Set(value As Integer)
            _AttachedUserId = value
        End Set
    End Property

    <DMPAttributes.DMPProperty("IPR_N_CODIGO")> _
    Public Overrides Property ItemProcessId As Integer
        Get
            Return _ItemProcessId
        End Get
        Set(value As Integer)
            _ItemProcessId = value
        End Set
    End Property

    <DMPAttributes.DMPProperty("ETI_C_APELIDOETAPA")> _
    Public Overrides Property MacroStep As String
        Get
            Return _MacroStep
        End Get
        Set(value As String)
            _MacroStep = value
        End Set
    End Property

    <DMPAttributes.DMPProperty("ETIDEADLINE")> _
    Public Overrides Property DeadlineEtapaItem As Date?
        Get
            Return _DeadlineEtapaItem
        End Get
        Set(value As Date?)
            _DeadlineEtapaItem = value
        End Set
    End Property
End Class
End Namespace
