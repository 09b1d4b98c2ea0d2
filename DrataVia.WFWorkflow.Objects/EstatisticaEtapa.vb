''' <summary>
''' Maps one row of WFESE_ESTATISTICA_ETAPA, pairing an item's process and step references with
''' start, end and deadline dates, two Double values and the executor's id and name. The dates are
''' Nullable, so a row with no end yet reads Fim.HasValue = False rather than a placeholder date.
''' Processo, Etapa and SLA are many-to-one references held as objects, while ItemProcessoId and
''' ItemEtapaId are plain integer columns. Identity for Equals and GetHashCode is the Id column
''' alone.
''' </summary>
<Serializable()> _
<DataMapper.DMPAttributes.DMPTableClassAttribute("WFWorkflow", "WFESE_ESTATISTICA_ETAPA")> _
Public Class EstatisticaEtapa

    Private _Id As Integer
    <DataMapper.DMPAttributes.DMPIdProperty("ESE_N_ID", 0, False)> _
    Public Property Id() As Integer
        Get
            Return _Id
        End Get
        Set(ByVal value As Integer)
            _Id = value
        End Set
    End Property

    ''' <summary>
    ''' Held as a raw integer column, not a reference, so reading it yields only the key and no
    ''' related object.
    ''' </summary>
    Private _ItemProcessoId As Integer
    <DataMapper.DMPAttributes.DMPProperty("ESE_N_IPR_N_CODIGO", 0, Nothing, False, False)> _
    Public Property ItemProcessoId() As Integer
        Get
            Return _ItemProcessoId
        End Get
        Set(ByVal value As Integer)
            _ItemProcessoId = value
        End Set
    End Property

    Private _Inicio As Nullable(Of Date)
    <DataMapper.DMPAttributes.DMPProperty("ESE_D_INICIO", 0, Nothing, False, False)> _
    Public Property Inicio() As Nullable(Of Date)
        Get
            Return _Inicio
        End Get
        Set(ByVal value As Nullable(Of Date))
            _Inicio = value
        End Set
    End Property

    Private _Fim As Nullable(Of Date)
    <DataMapper.DMPAttributes.DMPProperty("ESE_D_FIM", 0, Nothing, False, False)> _
    Public Property Fim() As Nullable(Of Date)
        Get
            Return _Fim
        End Get
        Set(ByVal value As Nullable(Of Date))
            _Fim = value
        End Set
    End Property

    ''' <summary>
    ''' PrazoFull and PrazoReal are Doubles that stay 0 until set; nothing in this class computes
    ''' them.
    ''' </summary>
    Private _PrazoFull As Double
    <DataMapper.DMPAttributes.DMPProperty("ESE_N_PRAZOFULL", 0, Nothing, False, False)> _
    Public Property PrazoFull() As Double
        Get
            Return _PrazoFull
        End Get
        Set(ByVal value As Double)
            _PrazoFull = value
        End Set
    End Property

    Private _PrazoReal As Double
    <DataMapper.DMPAttributes.DMPProperty("ESE_N_PRAZOREAL", 0, Nothing, False, False)> _
    Public Property PrazoReal() As Double
        Get
            Return _PrazoReal
        End Get
        Set(ByVal value As Double)
            _PrazoReal = value
        End Set
    End Property

    ''' <summary>
    ''' The executor is stored twice, as this integer in ESE_N_EXECID and as the NomeExecutor text;
    ''' nothing here keeps the two consistent, so both must be set together.
    ''' </summary>
    Private _Executor As Integer
    <DataMapper.DMPAttributes.DMPProperty("ESE_N_EXECID", 0, Nothing, False, False)> _
    Public Property Executor() As Integer
        Get
            Return _Executor
        End Get
        Set(ByVal value As Integer)
            _Executor = value
        End Set
    End Property

    Private _NomeExecutor As String
    <DataMapper.DMPAttributes.DMPProperty("ESE_C_EXECNAME", 80, Nothing, False, False)> _
    Public Property NomeExecutor() As String
        Get
            Return _NomeExecutor
        End Get
        Set(ByVal value As String)
            _NomeExecutor = value
        End Set
    End Property

    Private _Processo As Processo
    <DataMapper.DMPAttributes.DMPManyToOneAttribute(GetType(Processo), "ESE_N_PRO_N_CODIGO", DataMapper.DMPAttributes.DMPCascade.None, False, False)> _
    Public Property Processo() As Processo
        Get
            Return _Processo
        End Get
        Set(ByVal value As Processo)
            _Processo = value
        End Set
    End Property

    Private _Etapa As EtapaProcesso
    ''' <summary>
    ''' Declared with DMPCascade.None, like Processo and SLA.
    ''' </summary>
    <DataMapper.DMPAttributes.DMPManyToOneAttribute(GetType(EtapaProcesso), "ESE_N_ETA_N_CODIGO", DataMapper.DMPAttributes.DMPCascade.None, False, False)> _
    Public Property Etapa() As EtapaProcesso
        Get
            Return _Etapa
        End Get
        Set(ByVal value As EtapaProcesso)
            _Etapa = value
        End Set
    End Property

    Private _SLA As EtapaSla
    ''' <summary>
    ''' References EtapaSla through the ESE_N_ETS_CODIGO column.
    ''' </summary>
    <DataMapper.DMPAttributes.DMPManyToOneAttribute(GetType(EtapaSla), "ESE_N_ETS_CODIGO", DataMapper.DMPAttributes.DMPCascade.None, False, False)> _
    Public Property SLA As EtapaSla
        Get
            Return _SLA
        End Get
        Set(value As EtapaSla)
            _SLA = value
        End Set
    End Property

    Private _ItemEtapaId As Integer
    ''' <summary>
    ''' A second raw integer key beside ItemProcessoId; no reference property in this class feeds
    ''' it, so it must be set explicitly.
    ''' </summary>
    <DataMapper.DMPAttributes.DMPProperty("ESE_N_ETI_N_CODIGO", 0, Nothing, False, False)> _
    Public Property ItemEtapaId() As Integer
        Get
            Return _ItemEtapaId
        End Get
        Set(ByVal value As Integer)
            _ItemEtapaId = value
        End Set
    End Property

    Private _DeadLine As Date?
    <DataMapper.DMPAttributes.DMPProperty("ESE_D_DEADLINE", 0, Nothing, False, False)>
    Public Property DeadLine As Date?
        Get
            Return _DeadLine
        End Get
        Set(ByVal value As Date?)
            _DeadLine = value
        End Set
    End Property

    Public Overrides Function Equals(obj As Object) As Boolean
        Dim other As EstatisticaEtapa = TryCast(obj, EstatisticaEtapa)
        ' Only Id is compared, so two unsaved instances that both still hold Id 0 compare equal.
        If other IsNot Nothing AndAlso Id = other.Id Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' Returns Id directly so the hash agrees with Equals.
        Return Id
    End Function
End Class
