' Describes how an activity calls an external flow, as one record keyed by the activity id. The
' record holds the entry point, whether the call is synchronous, which item the called flow runs
' on, and which attachments it gets. The DMP attributes pair each property with a column of the
' workflow table. Equality and hashing use AtividadeId alone, so a set or dictionary holds at most
' one record per activity.
Imports DrataVia.DataMapper.DMPAttributes

<System.Serializable()> _
<DMPTableClass("WFWorkflow", "MWFXT_FLUXOEXTERNO")> _
Public Class FluxoExterno

    ' Declarations
    Private _AtividadeId As Integer
    Private _PontoEntrada As Integer
    Private _Sincrono As Boolean
    Private _NovoItem As Integer
    Private _ListaAnexos As String
    Private _PropagaAnexos As Integer

    ' Methods
#Region " Properties "

    ''' <summary>
    ''' AtividadeId is the identity column and the only value Equals and GetHashCode read, so
    ''' changing it on an object already stored in a hashed collection leaves that object under its
    ''' old hash.
    ''' </summary>
    <DMPIdProperty("FXT_N_ATV_N_CODIGO", (0), True)> _
    Public Property AtividadeId() As Integer
        Get
            Return CInt(Me._AtividadeId)
        End Get
        Set(ByVal Value As Integer)
            Me._AtividadeId = Value
        End Set
    End Property

    <DMPProperty("FXT_N_PEN_N_CODIGO", (0))> _
    Public Property PontoEntrada() As Integer
        Get
            Return CInt(Me._PontoEntrada)
        End Get
        Set(ByVal Value As Integer)
            Me._PontoEntrada = Value
        End Set
    End Property

    <DMPProperty("FXT_N_SINCRONO", (0))> _
    Public Property Sincrono() As Boolean
        Get
            Return CBool(Me._Sincrono)
        End Get
        Set(ByVal Value As Boolean)
            Me._Sincrono = Value
        End Set
    End Property

    ''' <summary>
    ''' NovoItem stores a TipoItem value as a plain Integer; a new object starts at 0, which reads
    ''' as Nenhum.
    ''' </summary>
    <DMPProperty("FXT_N_NOVOITEM", (0))> _
    Public Property NovoItem() As Integer
        Get
            Return CInt(Me._NovoItem)
        End Get
        Set(ByVal Value As Integer)
            Me._NovoItem = Value
        End Set
    End Property

    <DMPProperty("FXT_C_LISTAANEXOS", (0))> _
    Public Property ListaAnexos() As String
        Get
            Return CStr(Me._ListaAnexos)
        End Get
        Set(ByVal Value As String)
            Me._ListaAnexos = Value
        End Set
    End Property

    ''' <summary>
    ''' PropagaAnexos stores a TipoPropagacao value as a plain Integer; its default of 0 reads as
    ''' Limpa.
    ''' </summary>
    <DMPProperty("FXT_N_PROPAGAANEXO", (0))> _
    Public Property PropagaAnexos() As Integer
        Get
            Return CInt(Me._PropagaAnexos)
        End Get
        Set(ByVal Value As Integer)
            Me._PropagaAnexos = Value
        End Set
    End Property

#End Region

#Region " Overrides "

    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        If (Me.AtividadeId = DirectCast(obj, FluxoExterno).AtividadeId) Then
            Return True
        End If

        Return False
    End Function 'Equals

    Public Overrides Function GetHashCode() As Integer
        Return Me.AtividadeId
    End Function 'GetHashCode

#End Region

#Region " Choices "

    ''' <summary>Which item the called flow runs on (NovoItem).</summary>
    Public Enum TipoItem As Short
        ''' <summary>
        ''' The stored properties are Integer, so compare them with these members through a cast,
        ''' e.g. CInt(TipoItem.Copia) is 2.
        ''' </summary>
        Nenhum = 0
        Novo = 1
        Copia = 2
        Existente = 3
    End Enum

    ''' <summary>How the execution of the called flow goes on for that item.</summary>
    Public Enum TipoExecucao As Short
        Nenhum = 0
        Permanece = 1
        Reset = 2
        Adiciona = 3
    End Enum

    ''' <summary>Which attachments the called flow receives (PropagaAnexos).</summary>
    Public Enum TipoPropagacao As Short
        Limpa = 0
        Configura = 1
        Herda = 2
    End Enum

#End Region

End Class
