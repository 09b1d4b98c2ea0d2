' Maps a row of the PainelListagemUser source onto a PainelListagem panel entry. It carries the
' same step item, start date, attached user, step alias, process item and deadline columns as
' PainelListagemBase, plus a user id from ETE_N_USR_N_ID. PainelId aliases EtapaItemId, so the
' step item code identifies the panel and the two names always change together.
Imports DrataVia.DataMapper

Namespace Listagem

<Serializable()> _
<DMPAttributes.DMPTableClass("WFWorkflow", "PainelListagemUser")> _
Public Class PainelListagemUser
    Inherits PainelListagem

    ''' <summary>
    ''' Setting PainelId to 15 stores 15 in _EtapaItemId, so EtapaItemId reads 15 as well.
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
    ''' UserId comes from an ETE_ column, unlike the ETI_ and IPR_ fields, and it is kept separate
    ''' from AttachedUserId, which maps ETI_N_USU_VINCULADO.
    ''' </summary>
    Private _UserId As Integer

    Private _StepStartDate As Nullable(Of Date)

    Private _AttachedUserId As Integer

    Private _MacroStep As String

    Private _ItemProcessId As Integer

    Private _DeadlineEtapaItem As Nullable(Of Date)

    ''' <summary>
    ''' The id column, the same one PainelListagemBase uses.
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

    <DMPAttributes.DMPProperty("ETE_N_USR_N_ID")> _
    Public Overrides Property UserId As Integer
        Get
            Return _UserId
        End Get
        Set(value As Integer)
            _UserId = value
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

    <DMPAttributes.DMPProperty("ETI_C_APELIDOETAPA")> _
    Public Overrides Property MacroStep As String
        Get
            Return _MacroStep
        End Get
        Set(value As String)
            _MacroStep = value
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

    ''' <summary>
    ''' Nullable, so an item without a deadline holds Nothing rather than a default date.
    ''' </summary>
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
