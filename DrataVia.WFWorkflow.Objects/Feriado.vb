' Holiday row in table WFER_FERIADO that holds day, month and year as separate Short values, plus
' a location id string and a name. No date validation happens here, so values such as day 31 with
' month 2 are stored as given. Equality and hashing use Id alone.
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.WFWorkflow

<Serializable()> _
<DMPTableClass("WFWorkflow", "WFER_FERIADO")> _
Public Class Feriado
    Private _Id As Integer
    Private _Dia As Short
    Private _Mes As Short
    Private _Ano As Short
    Private _LocalId As String
    Private _Nome As String


    <DMPIdProperty("FER_N_CODIGO", 0)> _
    Public Property Id As Integer
        Get
            Return _Id
        End Get
        Set(ByVal value As Integer)
            _Id = value
        End Set
    End Property

    <DMPProperty("FER_N_DIA", 0)> _
    Public Property Dia As Short
        Get
            Return _Dia
        End Get
        Set(ByVal value As Short)
            _Dia = value
        End Set
    End Property

    <DMPProperty("FER_N_MES", 0)> _
    Public Property Mes As Short
        Get
            Return _Mes
        End Get
        Set(ByVal value As Short)
            _Mes = value
        End Set
    End Property

    <DMPProperty("FER_N_ANO", 0)> _
    Public Property Ano As Short
        Get
            Return _Ano
        End Get
        Set(ByVal value As Short)
            _Ano = value
        End Set
    End Property

    ''' <summary>
    ''' Only LocalId passes 10 as the second attribute argument; the other properties in this class
    ''' pass 0.
    ''' </summary>
    <DMPProperty("FER_N_LOC_ID", 10)> _
    Public Property LocalId As String
        Get
            Return _LocalId
        End Get
        Set(ByVal value As String)
            _LocalId = value
        End Set
    End Property

    <DMPProperty("FER_C_NOME", 0)> _
    Public Property Nome As String
        Get
            Return _Nome
        End Get
        Set(ByVal value As String)
            _Nome = value
        End Set
    End Property

    ''' <summary>
    ''' TryCast makes a Nothing or non-Feriado argument return False instead of throwing. Otherwise
    ''' an equal Id means equal, consistent with GetHashCode.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        Dim outro As Feriado = TryCast(obj, Feriado)
        If outro IsNot Nothing AndAlso Id = outro.Id Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return Id
    End Function
End Class
