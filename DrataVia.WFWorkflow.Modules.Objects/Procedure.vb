' Persistable stored-procedure step for an activity, tagged with the MWPRC_PROCEDURE table name.
' It holds a connection alias, a procedure name, an access list, a parameters string, an
' attachment alias, and the ExportXML and AllowEmpty flags. Every member is a plain get/set field,
' and nothing in this class trims or checks string lengths against the numbers given in the
' attributes. AtividadeId alone decides equality and hashing. ProcedureConfig beside it is a
' separate field-only holder for one parameter.
Imports DrataVia.Framework
Imports DrataVia.Framework.Core
Imports DrataVia.DataMapper.DMP
Imports DrataVia.DataMapper.DMP.DMPConstants
Imports DrataVia.DataMapper.DMPAttributes

<Serializable()>
<DMPTableClass("WFWorkflow", "MWPRC_PROCEDURE")>
Public Class Procedure
#Region "Methods"

    Public Sub New()
    End Sub

#End Region

#Region "Properties"
    Private _AtividadeId As Integer

    <DMPIdProperty("PRC_N_ATV_N_CODIGO", Nothing, True)>
    Public Property AtividadeId() As Integer
        Get
            Return _AtividadeId
        End Get
        Set(ByVal value As Integer)
            _AtividadeId = value
        End Set
    End Property

    Private _ConnectionAlias As String

    <DMPProperty("PRC_C_CONNECTION", 50, Nothing, False, False)>
    Public Property ConnectionAlias() As String
        Get
            Return _ConnectionAlias
        End Get
        Set(ByVal value As String)
            _ConnectionAlias = value
        End Set
    End Property

    Private _NomeProcedure As String

    <DMPProperty("PRC_C_PROCNAME", 100, Nothing, False, False)>
    Public Property NomeProcedure() As String
        Get
            Return _NomeProcedure
        End Get
        Set(ByVal value As String)
            _NomeProcedure = value
        End Set
    End Property

    Private _ListaAcesso As String

    <DMPProperty("PRC_C_LISTAACESSO", 100, Nothing, False, False)>
    Public Property ListaAcesso() As String
        Get
            Return _ListaAcesso
        End Get
        Set(ByVal value As String)
            _ListaAcesso = value
        End Set
    End Property

    Private _ExportXML As Boolean

    <DMPProperty("PRC_N_EXPORTXML", Nothing, Nothing, False, False)>
    Public Property ExportXML() As Boolean
        Get
            Return _ExportXML
        End Get
        Set(ByVal value As Boolean)
            _ExportXML = value
        End Set
    End Property

    ''' <summary>
    ''' Parametros is kept as one opaque string; this class neither parses nor validates its
    ''' content.
    ''' </summary>
    Private _Parametros As String

    <DMPProperty("PRC_C_PARAMETROS", Nothing, Nothing, False, False)>
    Public Property Parametros() As String
        Get
            Return _Parametros
        End Get
        Set(ByVal value As String)
            _Parametros = value
        End Set
    End Property


    Private _AliasAnexo As String

    <DMPProperty("PRC_C_ALIAS", Nothing, Nothing, False, False)>
    Public Property AliasAnexo() As String
        Get
            Return _AliasAnexo
        End Get
        Set(ByVal value As String)
            _AliasAnexo = value
        End Set
    End Property

    Private _AllowEmpty As Boolean
    <DMPProperty("PRC_N_ALLOWEMPTY", Nothing, Nothing, False, False)>
    Public Property AllowEmpty() As Boolean
        Get
            Return _AllowEmpty
        End Get
        Set(ByVal value As Boolean)
            _AllowEmpty = value
        End Set
    End Property


#End Region

    ''' <summary>
    ''' Only AtividadeId is compared, so two Procedure objects with different NomeProcedure values
    ''' but the same activity id are equal. The argument must be a Procedure for the cast to
    ''' succeed.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean

        If AtividadeId = CType(obj, Procedure).AtividadeId Then

            Equals = True
        Else
            Equals = False

        End If

    End Function

    ''' <summary>
    ''' Uses the same value as Equals, so equal procedures always share a hash code.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        GetHashCode = AtividadeId
    End Function

End Class

''' <summary>
''' Uses public fields rather than properties, and keeps a ParamTestValue alongside ParamValue so
''' one parameter carries both values.
''' </summary>
Public Class ProcedureConfig
    Public ParamName As String
    Public ParamValue As String
    Public ParamTestValue As String
End Class
