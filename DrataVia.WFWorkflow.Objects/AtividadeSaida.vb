' Describes one possible exit of an activity: a title, a value, an identifier and a link back to
' the owning Atividade, which is mapped many-to-one but excluded from JSON. New instances get a
' GUID identifier. Equality and hashing use only Id.
Imports DrataVia.DataMapper.DMPAttributes
Imports Newtonsoft.Json
''' <summary>
''' Define uma saída para uma atividade de fluxo
''' </summary>
<Serializable()> _
<DMPTableClass("WFWorkflow", "WATS_ATIVIDADE_SAIDA")> _
Public Class AtividadeSaida
    Private _Id As Int32
    Private _Titulo As String
    Private _Valor As String
    Private _Atividade As Atividade
    Private _Identifier As String


    ''' <summary>
    ''' Novo ID da saída referente a esta atividade
    ''' </summary>
    <DMPIdProperty("ATS_N_CODIGO")> _
    Public Property Id() As Int32
        Get
            Return Me._Id
        End Get
        Set(ByVal value As Int32)
            Me._Id = value
        End Set
    End Property

    <DMPProperty("ATS_C_TITULO", 200)> _
    Public Property Titulo() As String
        Get
            Return _Titulo
        End Get
        Set(ByVal value As String)
            _Titulo = value
        End Set
    End Property

    <DMPProperty("ATS_C_VALOR", 30)> _
    Public Property Valor() As String
        Get
            Return _Valor
        End Get
        Set(ByVal value As String)
            _Valor = value
        End Set
    End Property


    ''' <summary>
    ''' JsonIgnore on this back-reference means serializing an exit does not serialize its parent
    ''' activity.
    ''' </summary>
    <DMPManyToOne(GetType(Atividade), "ATS_N_ATV_N_CODIGO")> _
    <JsonIgnore()> _
    Public Property Atividade() As Atividade
        Get
            Return Me._Atividade
        End Get
        Set(ByVal value As Atividade)
            Me._Atividade = value
        End Set
    End Property


    <DMPProperty("ATS_C_IDENTIFIER")> _
    Public Property Identifier() As String
        Get
            Return Me._Identifier
        End Get
        Set(ByVal value As String)
            Me._Identifier = value
        End Set
    End Property

    ''' <summary>
    ''' Assigns a fresh GUID string to Identifier, so every new exit starts with its own identifier
    ''' until one is assigned.
    ''' </summary>
    Public Sub New()
        Me.Identifier = Guid.NewGuid().ToString()

    End Sub

    ''' <summary>
    ''' Nothing and other types return False. Exits with the same Id, including two unsaved ones at
    ''' 0, compare equal.
    ''' </summary>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        Return obj IsNot Nothing AndAlso TypeOf obj Is AtividadeSaida AndAlso CType(obj, AtividadeSaida).Id = Me.Id
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return Me.Id
    End Function

End Class
