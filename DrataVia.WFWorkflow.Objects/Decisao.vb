' Holds one decision record and its values: name, status, user count, signature flag, order, and
' the EtapaProcesso it belongs to. Each stored property carries a DMP attribute with a column
' name. The Etapa reference is mapped many-to-one and excluded from Json.NET output. Equality and
' hashing rest on Id alone.
Imports System
Imports DrataVia.DataMapper.DMPAttributes
Imports Newtonsoft.Json

<Serializable()>
<DMPTableClass("WFWorkflow", "WDEC_DECISAO")>
Public Class Decisao

    Private _Id As Integer
    Private _PartId As Integer
    Private _Nome As String
    Private _Status As String
    ''' <summary>
    ''' Stored as Short, so values are limited to −32768 through 32767.
    ''' </summary>
    Private _QtdUsers As Short
    Private _Assinar As Boolean
    ''' <summary>
    ''' Also a Short, with the same range limit as QtdUsers.
    ''' </summary>
    Private _Ordem As Short
    Private _Etapa As EtapaProcesso

    <DMPIdProperty("DEC_N_CODIGO")>
    Public Property Id() As Integer
        Get
            Return _Id
        End Get
        Set(ByVal value As Integer)
            _Id = value
        End Set
    End Property


    <DMPProperty("DEC_N_PART_ID")>
    Public Property PartId() As Integer
        Get
            Return _PartId
        End Get
        Set(ByVal value As Integer)
            _PartId = value
        End Set
    End Property

    <DMPProperty("DEC_C_NOME", 30)>
    Public Property Nome() As String
        Get
            Return _Nome
        End Get
        Set(ByVal value As String)
            _Nome = value
        End Set
    End Property

    <DMPProperty("DEC_C_STATUS")>
    Public Property Status() As String
        Get
            Return _Status
        End Get
        Set(ByVal value As String)
            _Status = value
        End Set
    End Property

    <DMPProperty("DEC_N_QTD_USERS")>
    Public Property QtdUsers() As Short
        Get
            Return _QtdUsers
        End Get
        Set(ByVal value As Short)
            _QtdUsers = value
        End Set
    End Property

    <DMPProperty("DEC_N_ASSINAR")>
    Public Property Assinar() As Boolean
        Get
            Return _Assinar
        End Get
        Set(ByVal value As Boolean)
            _Assinar = value
        End Set
    End Property

    <DMPProperty("DEC_N_ORDEM")>
    Public Property Ordem() As Short
        Get
            Return _Ordem
        End Get
        Set(ByVal value As Short)
            _Ordem = value
        End Set
    End Property

    ''' <summary>
    ''' JsonIgnore keeps the owning step out of serialized output, so a decision's JSON does not
    ''' include its EtapaProcesso.
    ''' </summary>
    <DMPManyToOne(GetType(EtapaProcesso), "DEC_N_ETA_N_CODIGO")>
    <JsonIgnore()>
    Public Property Etapa() As EtapaProcesso
        Get
            Return _Etapa
        End Get
        Set(ByVal value As EtapaProcesso)
            _Etapa = value
        End Set
    End Property

    ''' <summary>
    ''' Looks only at Id after the type test. Any two unsaved decisions with Id 0 are therefore
    ''' equal, and they also share hash 0 from GetHashCode.
    ''' </summary>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        Return obj IsNot Nothing AndAlso TypeOf obj Is Decisao AndAlso CType(obj, Decisao).Id = Me.Id
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return Me.Id
    End Function

End Class
