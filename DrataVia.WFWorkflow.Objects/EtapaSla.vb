' Service-level band for workflow steps, mapped to table WETS_ETAPA_SLA with a name, a colour
' text, an order number and two flags. Equality and hashing use Id alone, and the nested
' FaltaAtraso type gives callers an exception type scoped to this class.
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.WFWorkflow

<Serializable()> _
<DMPTableClass("WFWorkflow", "WETS_ETAPA_SLA")> _
Public Class EtapaSla
    Private strListaEdicao As String
    Private _Id As Integer
    Private _Nome As String
    Private _Cor As String
    Private _Ordem As Integer
    Private _GeraAtraso As Boolean
    Private _Ativo As Boolean

    ''' <summary>
    ''' Nome and Cor start empty rather than Nothing; Ordem, GeraAtraso and Ativo keep their
    ''' defaults of 0 and False.
    ''' </summary>
    Public Sub New()
        Nome = String.Empty
        Cor = String.Empty
    End Sub

    <DMPIdProperty("ETS_N_CODIGO", 0)> _
    Public Overridable Property Id As Integer
        Get
            Return _Id
        End Get
        Set(ByVal value As Integer)
            _Id = value
        End Set
    End Property

    <DMPProperty("ETS_C_NOME", 0)> _
    Public Overridable Property Nome As String
        Get
            Return _Nome
        End Get
        Set(ByVal value As String)
            _Nome = value
        End Set
    End Property

    <DMPProperty("ETS_C_COR", 0)> _
    Public Overridable Property Cor As String
        Get
            Return _Cor
        End Get
        Set(ByVal value As String)
            _Cor = value
        End Set
    End Property

    <DMPProperty("ETS_N_ORDEM", 0)> _
    Public Overridable Property Ordem As Integer
        Get
            Return _Ordem
        End Get
        Set(ByVal value As Integer)
            _Ordem = value
        End Set
    End Property

    <DMPProperty("ETS_N_ATRASO", 0)> _
    Public Overridable Property GeraAtraso As Boolean
        Get
            Return _GeraAtraso
        End Get
        Set(ByVal value As Boolean)
            _GeraAtraso = value
        End Set
    End Property

    <DMPProperty("ETS_B_ACTIVE", 0)> _
    Public Overridable Property Ativo As Boolean
        Get
            Return _Ativo
        End Get
        Set(ByVal value As Boolean)
            _Ativo = value
        End Set
    End Property

    ''' <summary>
    ''' Nothing or an object of another type gives False. Objects with equal Id are equal, including
    ''' two new ones that both have Id 0.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        Return obj IsNot Nothing _
        AndAlso TypeOf (obj) Is Objects.EtapaSla _
        AndAlso DirectCast(obj, Objects.EtapaSla).Id = Id

    End Function

    Public Overrides Function GetHashCode() As Integer
        Return Id
    End Function

    ''' <summary>
    ''' Adds no members to Exception, so it carries only what the base constructors accept.
    ''' </summary>
    Public Class FaltaAtraso
        Inherits Exception

    End Class

End Class
