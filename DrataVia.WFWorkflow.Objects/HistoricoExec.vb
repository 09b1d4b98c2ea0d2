' Maps a row of WHIS_HISTORICO_ITEM to an object holding the workflow item, subprocess, action and
' event ids plus a nullable recording timestamp. Each property reads or writes a private field,
' and its attribute names the column. Equality and hashing depend only on Id.
Imports DrataVia.DataMapper.DMPAttributes

<Serializable>
<DMPTableClass("WFWorkflow", "WHIS_HISTORICO_ITEM")>
Public Class HistoricoExec

#Region "Propriedades"
    Private _Id As Integer
    Private _ItemWorkflowId As Integer
    Private _SubProcessId As Integer
    Private _Gravacao As Nullable(Of DateTime)
    Private _TipoAcao As Integer
    Private _AcaoId As Integer
    Private _EventoId As Integer

#Region "Public"
    <DMPIdProperty("HIS_N_CODIGO")>
    Public Property Id() As Integer
        Get
            Return _Id
        End Get
        Set(ByVal value As Integer)
            _Id = value
        End Set
    End Property

    <DMPProperty("HIS_N_IWF_N_CODIGO")>
    Public Property ItemWorkflowId() As Integer
        Get
            Return _ItemWorkflowId
        End Get
        Set(ByVal value As Integer)
            _ItemWorkflowId = value
        End Set
    End Property

    <DMPProperty("HIS_ISP_N_ID")>
    Public Property SubProcessId() As Integer
        Get
            Return _SubProcessId
        End Get
        Set(ByVal value As Integer)
            _SubProcessId = value
        End Set
    End Property

    ''' <summary>
    ''' Nullable, so a row with no recording time yields Nothing rather than a default date.
    ''' </summary>
    <DMPProperty("HIS_D_GRAVACAO")>
    Public Property Gravacao() As Nullable(Of DateTime)
        Get
            Return _Gravacao
        End Get
        Set(ByVal value As Nullable(Of DateTime))
            _Gravacao = value
        End Set
    End Property

    ''' <summary>
    ''' Declared Friend, unlike the other mapped properties, so code outside this assembly can
    ''' neither read nor set the action type.
    ''' </summary>
    <DMPProperty("HIS_N_TIPOACAO")>
    Friend Property TipoAcao() As Integer
        Get
            Return _TipoAcao
        End Get
        Set(ByVal value As Integer)
            _TipoAcao = value
        End Set
    End Property

    <DMPProperty("HIS_N_ACAOID")>
    Public Property AcaoId() As Integer
        Get
            Return _AcaoId
        End Get
        Set(ByVal value As Integer)
            _AcaoId = value
        End Set
    End Property

    <DMPProperty("HIS_N_EVE_N_ID")>
    Public Property EventoId() As Integer
        Get
            Return _EventoId
        End Get
        Set(ByVal value As Integer)
            _EventoId = value
        End Set
    End Property
    Public Overrides Function Equals(obj As Object) As Boolean
        ' DirectCast runs without a prior type check. Passing another type throws
        ' InvalidCastException, and passing Nothing throws NullReferenceException on .Id. Only
        ' matching Ids give True, for example two records with Id 12.
        If Id = DirectCast(obj, HistoricoExec).Id Then
            Return True
        End If
        Return False
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' Returns Id as the hash, which keeps it consistent with Id-only equality.
        Return Id
    End Function

#End Region

#End Region

End Class
