' Persistable rule record, tagged with the MWREG_REGRA table name, linking AtividadeSaidaId (the
' key) to an activity id, a condition string and an integer order. Unlike the sibling records, the
' key and the equality test use AtividadeSaidaId, not AtividadeId. Several rules can therefore
' share one AtividadeId and still be distinct.
Imports DrataVia.Framework
Imports DrataVia.Framework.Core
Imports DrataVia.DataMapper.DMP
Imports DrataVia.DataMapper.DMP.DMPConstants
Imports DrataVia.DataMapper.DMPAttributes

<Serializable()>
<DMPTableClass("WFWorkflow", "MWREG_REGRA")>
Public Class Regra
#Region "Methods"

    Public Sub New()
    End Sub

#End Region

#Region "Properties"
    Private _AtividadeSaidaId As Integer

    <DMPIdProperty("REG_N_ATS_N_CODIGO", Nothing, True)>
    Public Property AtividadeSaidaId() As Integer
        Get
            Return _AtividadeSaidaId
        End Get
        Set(ByVal value As Integer)
            _AtividadeSaidaId = value
        End Set
    End Property


    Private _AtividadeId As Integer

    ''' <summary>
    ''' Ordinary column, not the key; Equals ignores it, so repeats across rules are fine.
    ''' </summary>
    <DMPProperty("REG_N_ATV_N_CODIGO", Nothing, Nothing, False, False)>
    Public Property AtividadeId() As Integer
        Get
            Return _AtividadeId
        End Get
        Set(ByVal value As Integer)
            _AtividadeId = value
        End Set
    End Property


    Private _Condicao As String

    <DMPProperty("REG_C_CONDICAO", Nothing, Nothing, False, False)>
    Public Property Condicao() As String
        Get
            Return _Condicao
        End Get
        Set(ByVal value As String)
            _Condicao = value
        End Set
    End Property

    Private _ConditionOrder As Integer

    ''' <summary>
    ''' Stored as given; nothing here sorts rules by it or checks that values are unique.
    ''' </summary>
    <DMPProperty("REG_N_ORDER", Nothing, Nothing, False, False)>
    Public Property ConditionOrder() As Integer
        Get
            Return _ConditionOrder
        End Get
        Set(ByVal value As Integer)
            _ConditionOrder = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Rules with AtividadeSaidaId 5 are equal whether their Condicao or ConditionOrder differ or
    ''' not.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean

        If AtividadeSaidaId = CType(obj, Regra).AtividadeSaidaId Then

            Equals = True
        Else
            Equals = False

        End If

    End Function

    Public Overrides Function GetHashCode() As Integer
        GetHashCode = AtividadeSaidaId
    End Function

End Class
