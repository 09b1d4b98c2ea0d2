' Maps a row of the EtapasItem table to a plain object. Each private field backs one Overridable
' property, and that property's attribute names its column, with ETI_N_CODIGO marked as the
' identity column. Start date and deadline are nullable, so a missing value stays Nothing instead
' of a default date. Equality and hashing depend on Id alone.
Imports DrataVia.DataMapper.DMPAttributes

<Serializable>
<DMPTableClass("WFWorkflow", "EtapasItem")>
Public Class EtapasItem

#Region "Propriedades"
    Private _Id As Integer
    Private _ItemWorkflowId As Integer
    Private _ItemProcessoId As Integer
    Private _EtapaId As Integer
    Private _UsuVinculado As Integer
    Private _UsuCriador As Integer
    Private _DataInicio As Nullable(Of DateTime)
    Private _Deadline As Nullable(Of DateTime)
    Private _SubProcessId As Integer


#Region "Public"
    ''' <summary>
    ''' Id is both the hash code and the only equality key. Changing it while the object is in a
    ''' hash set or is a dictionary key makes the object unreachable there.
    ''' </summary>
    <DMPIdProperty("ETI_N_CODIGO")>
    Public Overridable Property Id() As Integer
        Get
            Return _Id
        End Get
        Set(ByVal value As Integer)
            _Id = value
        End Set
    End Property

    <DMPProperty("IPR_N_IWF_N_CODIGO")>
    Public Overridable Property ItemWorkflowId() As Integer
        Get
            Return _ItemWorkflowId
        End Get
        Set(ByVal value As Integer)
            _ItemWorkflowId = value
        End Set
    End Property

    <DMPProperty("ETI_N_IPR_N_CODIGO")>
    Public Overridable Property ItemProcessoId() As Integer
        Get
            Return _ItemProcessoId
        End Get
        Set(ByVal value As Integer)
            _ItemProcessoId = value
        End Set
    End Property

    <DMPProperty("ETI_N_ETA_N_CODIGO")>
    Public Overridable Property EtapaId() As Integer
        Get
            Return _EtapaId
        End Get
        Set(ByVal value As Integer)
            _EtapaId = value
        End Set
    End Property

    <DMPProperty("ETI_N_USU_VINCULADO")>
    Public Overridable Property UsuVinculado() As Integer
        Get
            Return _UsuVinculado
        End Get
        Set(ByVal value As Integer)
            _UsuVinculado = value
        End Set
    End Property

    <DMPProperty("ETI_N_USU_CRIADOR")>
    Public Overridable Property UsuCriador() As Integer
        Get
            Return _UsuCriador
        End Get
        Set(ByVal value As Integer)
            _UsuCriador = value
        End Set
    End Property

    ''' <summary>
    ''' Nullable, so a row without a start date keeps Nothing rather than DateTime.MinValue. The
    ''' same holds for Deadline below.
    ''' </summary>
    <DMPProperty("ETI_D_INICIO")>
    Public Overridable Property DataInicio() As Nullable(Of DateTime)
        Get
            Return _DataInicio
        End Get
        Set(ByVal value As Nullable(Of DateTime))
            _DataInicio = value
        End Set
    End Property

    <DMPProperty("ETI_D_DEADLINE")>
    Public Overridable Property Deadline() As Nullable(Of DateTime)
        Get
            Return _Deadline
        End Get
        Set(ByVal value As Nullable(Of DateTime))
            _Deadline = value
        End Set
    End Property

    <DMPProperty("ETI_ISP_N_ID")>
    Public Overridable Property SubProcessId() As Integer
        Get
            Return _SubProcessId
        End Get
        Set(ByVal value As Integer)
            _SubProcessId = value
        End Set
    End Property

    Public Overrides Function Equals(obj As Object) As Boolean
        ' Casts without a type check. A non-EtapasItem argument raises InvalidCastException.
        ' Nothing passes the cast but then fails on .Id with NullReferenceException. Neither case
        ' returns False. Two objects with Id 5 are equal whatever their other fields hold.
        If Id = DirectCast(obj, EtapasItem).Id Then
            Return True
        End If
        Return False
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' Returns Id directly, so items with equal Id always fall in the same bucket, as Equals
        ' requires.
        Return Id
    End Function

#End Region

#End Region

End Class
