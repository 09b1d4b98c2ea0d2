' Workflow event row in table WEVE_EVENTO that links an origin to a successor, each given as a
' type number and an id, within a process and a part, together with a free-text status. The origin
' and successor pairs are plain integers with no many-to-one mapping, so resolving what they point
' to is left to the code that reads them. Equality and hashing rest on Id alone.
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.WFWorkflow

<Serializable()> _
<DMPTableClass("WFWorkflow", "WEVE_EVENTO")> _
Public Class Evento
    Private _Id As Integer
    Private _PartId As Integer
    Private _ProcessoId As Integer
    Private _OrigemTipo As Integer
    Private _OrigemId As Integer
    Private _SucessorTipo As Integer
    Private _SucessorId As Integer
    Private _Status As String

    <DMPIdProperty("EVE_N_CODIGO", 0)> _
    Public Property Id As Integer
        Get
            Return _Id
        End Get
        Set(ByVal value As Integer)
            _Id = value
        End Set
    End Property

    ''' <summary>
    ''' Mapped to column EVE_N_PART_ID_LINK, unlike the ETA_N_PART_ID column used for steps.
    ''' </summary>
    <DMPProperty("EVE_N_PART_ID_LINK", 0)> _
    Public Property PartId As Integer
        Get
            Return _PartId
        End Get
        Set(ByVal value As Integer)
            _PartId = value
        End Set
    End Property

    <DMPProperty("EVE_N_PRO_N_CODIGO", 0)> _
    Public Property ProcessoId As Integer
        Get
            Return _ProcessoId
        End Get
        Set(ByVal value As Integer)
            _ProcessoId = value
        End Set
    End Property

    <DMPProperty("EVE_N_ORIGEM_TIPO", 0)> _
    Public Property OrigemTipo As Integer
        Get
            Return _OrigemTipo
        End Get
        Set(ByVal value As Integer)
            _OrigemTipo = value
        End Set
    End Property


    <DMPProperty("EVE_N_ORIGEM_ID", 0)> _
    Public Property OrigemId As Integer
        Get
            Return _OrigemId
        End Get
        Set(ByVal value As Integer)
            _OrigemId = value
        End Set
    End Property

    <DMPProperty("EVE_N_SUCESSOR_TIPO", 0)> _
    Public Property SucessorTipo As Integer
        Get
            Return _SucessorTipo
        End Get
        Set(ByVal value As Integer)
            _SucessorTipo = value
        End Set
    End Property

    <DMPProperty("EVE_N_SUCESSOR_ID", 0)> _
    Public Property SucessorId As Integer
        Get
            Return _SucessorId
        End Get
        Set(ByVal value As Integer)
            _SucessorId = value
        End Set
    End Property

    <DMPProperty("EVE_C_STATUS", 0)> _
    Public Property Status As String
        Get
            Return _Status
        End Get
        Set(ByVal value As String)
            _Status = value
        End Set
    End Property

    ''' <summary>
    ''' obj is cast to Evento with DirectCast, so the argument must be an Evento. Matching Id alone
    ''' decides the result, and GetHashCode returns that Id so equal events hash alike.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        If Id = DirectCast(obj, Evento).Id Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return Id
    End Function
End Class
