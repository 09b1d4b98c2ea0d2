''' <summary>
''' Maps one row of WETC_ETAPA_CONDENSADOR that links a Node to a step id, with equality based on
''' Id. Only Id, Condensador and EtapaId carry mapping attributes; NodeId and Etapa are in-memory
''' companions that this class neither loads nor stores.
''' </summary>
<Serializable()> _
<DataMapper.DMPAttributes.DMPTableClassAttribute("WFWorkflow", "WETC_ETAPA_CONDENSADOR")> _
Public Class EtapaCondensador

    Private _Id As Integer
    <DataMapper.DMPAttributes.DMPIdProperty("ETC_N_ID", 0, False)> _
    Public Property Id() As Integer
        Get
            Return _Id
        End Get
        Set(ByVal value As Integer)
            _Id = value
        End Set
    End Property

    Private _Condensador As Node
    <DataMapper.DMPAttributes.DMPManyToOneAttribute(GetType(Node), "ETC_N_NOD_N_ID", DataMapper.DMPAttributes.DMPCascade.None, False, False)> _
    Public Property Condensador() As Node
        Get
            Return _Condensador
        End Get
        Set(ByVal value As Node)
            _Condensador = value
            ' Setting Condensador to a node also copies the node's Id into NodeId so the two stay
            ' aligned. A later direct NodeId assignment can make them differ.
            If value IsNot Nothing Then
                _NodeId = value.Id
            End If
        End Set
    End Property

    Private _NodeId As Integer
    ''' <summary>
    ''' With no mapping attribute, NodeId gets its value only from the Condensador setter or from a
    ''' direct assignment.
    ''' </summary>
    Public Property NodeId() As Integer
        Get
            Return _NodeId
        End Get
        Set(ByVal value As Integer)
            _NodeId = value
        End Set
    End Property

    Private _EtapaId As Integer
    <DataMapper.DMPAttributes.DMPProperty("ETC_N_ETA_N_CODIGO", 0, Nothing, False, False)> _
    Public Property EtapaId() As Integer
        Get
            Return _EtapaId
        End Get
        Set(ByVal value As Integer)
            _EtapaId = value
        End Set
    End Property

    Private _Etapa As EtapaProcesso
    ''' <summary>
    ''' Not mapped and not synced with EtapaId; setting one leaves the other as it was.
    ''' </summary>
    Public Property Etapa() As EtapaProcesso
        Get
            Return _Etapa
        End Get
        Set(ByVal value As EtapaProcesso)
            _Etapa = value
        End Set
    End Property

    Public Overrides Function Equals(obj As Object) As Boolean
        Dim other As EtapaCondensador = TryCast(obj, EtapaCondensador)
        ' Compares Id only, so any two instances with the same Id are equal.
        If other IsNot Nothing AndAlso Id = other.Id Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' Returns Id, keeping the hash in step with Equals.
        Return Id
    End Function
End Class
