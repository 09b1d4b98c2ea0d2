''' <summary>
''' Maps one row of WFESP_ESTATISTICA_PROCESSO with start and end dates, two Double values, the
''' requester's id and name, and references to Processo and EtapaSla. It mirrors the column layout
''' of EstatisticaEtapa under an ESP_ prefix, but it has no step reference and no deadline. Equals
''' and GetHashCode use Id alone.
''' </summary>
<Serializable()> _
<DataMapper.DMPAttributes.DMPTableClassAttribute("WFWorkflow", "WFESP_ESTATISTICA_PROCESSO")> _
Public Class EstatisticaProcesso

    Private _Id As Integer
    <DataMapper.DMPAttributes.DMPIdProperty("ESP_N_ID", 0, False)> _
    Public Property Id() As Integer
        Get
            Return _Id
        End Get
        Set(ByVal value As Integer)
            _Id = value
        End Set
    End Property

    ''' <summary>
    ''' A raw integer column with no matching reference object; the Processo property is a separate
    ''' many-to-one reference, and the two are not linked here.
    ''' </summary>
    Private _ItemProcessoId As Integer
    <DataMapper.DMPAttributes.DMPProperty("ESP_N_IPR_N_CODIGO", 0, Nothing, False, False)> _
    Public Property ItemProcessoId() As Integer
        Get
            Return _ItemProcessoId
        End Get
        Set(ByVal value As Integer)
            _ItemProcessoId = value
        End Set
    End Property

    Private _Inicio As Nullable(Of Date)
    <DataMapper.DMPAttributes.DMPProperty("ESP_D_INICIO", 0, Nothing, False, False)> _
    Public Property Inicio() As Nullable(Of Date)
        Get
            Return _Inicio
        End Get
        Set(ByVal value As Nullable(Of Date))
            _Inicio = value
        End Set
    End Property

    Private _Fim As Nullable(Of Date)
    <DataMapper.DMPAttributes.DMPProperty("ESP_D_FIM", 0, Nothing, False, False)> _
    Public Property Fim() As Nullable(Of Date)
        Get
            Return _Fim
        End Get
        Set(ByVal value As Nullable(Of Date))
            _Fim = value
        End Set
    End Property

    Private _PrazoFull As Double
    <DataMapper.DMPAttributes.DMPProperty("ESP_N_PRAZOFULL", 0, Nothing, False, False)> _
    Public Property PrazoFull() As Double
        Get
            Return _PrazoFull
        End Get
        Set(ByVal value As Double)
            _PrazoFull = value
        End Set
    End Property

    Private _PrazoReal As Double
    <DataMapper.DMPAttributes.DMPProperty("ESP_N_PRAZOREAL", 0, Nothing, False, False)> _
    Public Property PrazoReal() As Double
        Get
            Return _PrazoReal
        End Get
        Set(ByVal value As Double)
            _PrazoReal = value
        End Set
    End Property

    Private _Solicitante As Integer
    ''' <summary>
    ''' Solicitante is stored in ESP_N_EXECID and NomeSolicitante in ESP_C_EXECNAME; the column
    ''' names differ from the property names, so SQL that reads the table directly must use the
    ''' column names.
    ''' </summary>
    <DataMapper.DMPAttributes.DMPProperty("ESP_N_EXECID", 0, Nothing, False, False)> _
    Public Property Solicitante() As Integer
        Get
            Return _Solicitante
        End Get
        Set(ByVal value As Integer)
            _Solicitante = value
        End Set
    End Property

    Private _NomeSolicitante As String
    ''' <summary>
    ''' The name text is held apart from Solicitante, so both must be written together to stay
    ''' consistent.
    ''' </summary>
    <DataMapper.DMPAttributes.DMPProperty("ESP_C_EXECNAME", 255, Nothing, False, False)>
    Public Property NomeSolicitante() As String
        Get
            Return _NomeSolicitante
        End Get
        Set(ByVal value As String)
            _NomeSolicitante = value
        End Set
    End Property

    Private _Processo As Processo
    <DataMapper.DMPAttributes.DMPManyToOneAttribute(GetType(Processo), "ESP_N_PRO_N_CODIGO", DataMapper.DMPAttributes.DMPCascade.None, False, False)> _
    Public Property Processo() As Processo
        Get
            Return _Processo
        End Get
        Set(ByVal value As Processo)
            _Processo = value
        End Set
    End Property

    Private _SLA As EtapaSla
    ''' <summary>
    ''' Uses the same EtapaSla type as EstatisticaEtapa.SLA but takes its key from ESP_N_ETS_CODIGO.
    ''' </summary>
    <DataMapper.DMPAttributes.DMPManyToOneAttribute(GetType(EtapaSla), "ESP_N_ETS_CODIGO", DataMapper.DMPAttributes.DMPCascade.None, False, False)> _
    Public Property SLA As EtapaSla
        Get
            Return _SLA
        End Get
        Set(value As EtapaSla)
            _SLA = value
        End Set
    End Property

    Public Overrides Function Equals(obj As Object) As Boolean
        Dim outro As EstatisticaProcesso = TryCast(obj, EstatisticaProcesso)
        ' A non-EstatisticaProcesso argument or Nothing gives False; otherwise the Id values
        ' decide, so Id 7 against Id 7 is True.
        If outro IsNot Nothing AndAlso Id = outro.Id Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' Id doubles as the hash, so equal objects hash alike.
        Return Id
    End Function
End Class
