' Queued event entry in table WEVP_EVENTO_PENDENTE. It records the process item, step item, step,
' trigger and subprocess it belongs to, its execution order, its origin, and a link to another
' pending event id. Every reference is a plain integer id with no mapped navigation, and equality
' and hashing rest on Id alone.
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.WFWorkflow

<Serializable()> _
<DMPTableClass("WFWorkflow", "WEVP_EVENTO_PENDENTE")> _
Public Class EventoPendente
    Private _Id As Integer
    Private _ItemProcessoId As Integer
    Private _EtapaItemId As Integer
    Private _EtapaId As Integer
    ''' <summary>
    ''' TriggerId and ExecOrder are stored as plain integers; this class applies no ordering or
    ''' validation to them.
    ''' </summary>
    Private _TriggerId As Integer
    Private _ExecOrder As Integer
    Private _OrigemId As Integer
    Private _OrigemTipo As Integer
    Private _PendingEventId As Integer
    Private _SubProcessId As Integer

    <DMPIdProperty("EVP_N_CODIGO", 0)> _
    Public Overridable Property Id As Integer
        Get
            Return _Id
        End Get
        Set(ByVal value As Integer)
            _Id = value
        End Set
    End Property

    <DMPProperty("EVP_N_IPR_N_CODIGO", 0)> _
    Public Overridable Property ItemProcessoId As Integer
        Get
            Return _ItemProcessoId
        End Get
        Set(ByVal value As Integer)
            _ItemProcessoId = value
        End Set
    End Property


    <DMPProperty("EVP_N_ETI_N_CODIGO", 0)> _
    Public Overridable Property EtapaItemId As Integer
        Get
            Return _EtapaItemId
        End Get
        Set(ByVal value As Integer)
            _EtapaItemId = value
        End Set
    End Property

    <DMPProperty("EVP_N_ETA_N_CODIGO", 0)> _
    Public Overridable Property EtapaId As Integer
        Get
            Return _EtapaId
        End Get
        Set(ByVal value As Integer)
            _EtapaId = value
        End Set
    End Property

    <DMPProperty("EVP_N_TRIGGERID", 0)> _
    Public Overridable Property TriggerId As Integer
        Get
            Return _TriggerId
        End Get
        Set(ByVal value As Integer)
            _TriggerId = value
        End Set
    End Property

    <DMPProperty("EVP_N_ORDER", 0)> _
    Public Overridable Property ExecOrder As Integer
        Get
            Return _ExecOrder
        End Get
        Set(ByVal value As Integer)
            _ExecOrder = value
        End Set
    End Property

    ''' <summary>
    ''' OrigemId and OrigemTipo travel as a pair, like the origin fields of Evento, but map to
    ''' EVP_N_ORIGINID and EVP_N_ORIGINTYPE.
    ''' </summary>
    <DMPProperty("EVP_N_ORIGINID", 0)> _
    Public Overridable Property OrigemId As Integer
        Get
            Return _OrigemId
        End Get
        Set(ByVal value As Integer)
            _OrigemId = value
        End Set
    End Property


    <DMPProperty("EVP_N_ORIGINTYPE", 0)> _
    Public Overridable Property OrigemTipo As Integer
        Get
            Return _OrigemTipo
        End Get
        Set(ByVal value As Integer)
            _OrigemTipo = value
        End Set
    End Property


    ''' <summary>
    ''' Holds the Id of another pending event as a plain integer; a new instance carries 0, the
    ''' field default, until a link is set.
    ''' </summary>
    <DMPProperty("EVP_N_PENDINGID", 0)> _
    Public Overridable Property PendingEventId As Integer
        Get
            Return _PendingEventId
        End Get
        Set(ByVal value As Integer)
            _PendingEventId = value
        End Set
    End Property

    <DMPProperty("EVP_ISP_N_ID", 0)> _
    Public Overridable Property SubProcessId As Integer
        Get
            Return _SubProcessId
        End Get
        Set(ByVal value As Integer)
            _SubProcessId = value
        End Set
    End Property

    ''' <summary>
    ''' DirectCast requires obj to be an EventoPendente. The result then depends only on Id,
    ''' matching GetHashCode, so two entries with the same Id collapse to one in hash-based sets.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        If Id = DirectCast(obj, EventoPendente).Id Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return Id
    End Function
End Class
